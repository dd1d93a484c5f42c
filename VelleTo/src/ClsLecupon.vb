' Checks a customer's tier and sends sale transactions to a remote HTTP service, with the customer
' identified by CPF. A tier check reads the reply's type. A sale send builds either an itemised or
' a header-only transaction from the local coupon database, sends it, and records the exchange
' through Integracao_Logs. The CPF, base URL and authorization header are read from the instance
' on every call, so they must be set through a constructor or the properties before calling. Every
' request goes through WRequest, and replies are JSON parsed with Newtonsoft.Json.
Imports System.Net
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Globalization
Imports VelleTo.Integracao
Imports VelleTo.RetornosWS

''' <summary>
''' Shape of the tier-check reply: only type is read and compared with PREMIUM and BASIC, while cpf
''' is parsed but not used.
''' </summary>
<DataContract>
Public Class retLeCupon
    <DataMember> Public cpf As String
    <DataMember> Public type As String
End Class
<ComClass()>
Public Class ClsLecupon

    ''' <summary>
    ''' Holds the complete header value, already prefixed with "Basic ", so the getter returns
    ''' exactly what is sent.
    ''' </summary>
    Private _Str_Authorization As String

    Public Property CPFCliente As String
    Public Property Str_URLBase As String
    ''' <summary>
    ''' The setter adds the prefix itself, so assigning "abc" reads back as "Basic abc"; assign only
    ''' the credential part.
    ''' </summary>
    Public Property Str_Authorization As String
        Set(value As String)
            _Str_Authorization = "Basic " & value
        End Set
        Get
            Return _Str_Authorization
        End Get
    End Property
    Sub New()

    End Sub
    ''' <summary>
    ''' The parameter is untyped, so it arrives as Object and is converted to String when stored in
    ''' the auto-property's backing field.
    ''' </summary>
    Sub New(CPFCliente)
        _CPFCliente = CPFCliente
    End Sub
    ''' <summary>
    ''' Writes the backing field directly with the same "Basic " prefix the property setter adds.
    ''' </summary>
    Sub New(CPFCliente, Autorization)
        _CPFCliente = CPFCliente
        _Str_Authorization = "Basic " & Autorization
    End Sub

#Region "LedCupon"

    ''' <summary>
    ''' Sets iTipoUsuario to 1 for PREMIUM, 2 for BASIC and 0 for any other type, then returns True.
    ''' On any exception it returns False and leaves iTipoUsuario unchanged.
    ''' </summary>
    Public Function Lecupon_ValidarPremium(ByRef iTipoUsuario As Integer, Optional ByRef RetornoWS As String = "") As Boolean
        Try
            Dim strJson As String
            ' The URL is the base, then "checkcpf/", then the CPF, so Str_URLBase must end with a
            ' slash.
            Dim uri As String = Me.Str_URLBase & "checkcpf/" & Me.CPFCliente
            Dim retorno As retLeCupon

            strJson = JsonConvert.SerializeObject("")

            Dim postBytes = System.Text.Encoding.UTF8.GetBytes(strJson)

            ' A JSON null reply deserializes to Nothing, so reading type throws and the method
            ' returns False.
            retorno = JsonConvert.DeserializeObject(Of retLeCupon)(WRequest(New Uri(uri), postBytes, "application/json", "GET", Me.Str_Authorization, RetornoWS).ToString)
            If retorno.type = "PREMIUM" Then
                iTipoUsuario = 1
            ElseIf retorno.type = "BASIC" Then
                iTipoUsuario = 2
            Else
                iTipoUsuario = 0
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' "POST" sends the sale with its items; any other method sends only the header fields. It
    ''' returns True only when the reply is neither empty, "null" nor an error. RetLecupon is set
    ''' only when an exception is caught.
    ''' </summary>
    Public Function Lecupon_RegistrarVenda(Cupom As Int64, Filial As Int32, ByRef RetLecupon As String,
                                           Optional Metodo As String = "POST", Optional ByRef RetornoWS As String = "",
                                           Optional lCaixa As Int64 = 0, Optional sData As String = "", Optional lSerie As Int64 = 0) As Boolean
        ' Declared as Object so both transaction classes can be filled through the same late-bound
        ' field names.
        Dim objJson As Object = Nothing
        Dim objProducts As LstProducts
        Dim strsql As String
        Dim objitens As SQLite.SQLiteDataReader
        Dim objRetorno_Log As Object = Nothing
        Dim objgravar_log As Integracao_Logs = New Integracao_Logs
        Dim objSerialize As JsonSerializerSettings = New JsonSerializerSettings

        If Metodo = "POST" Then

            objJson = New LecuponTransaction
            objJson.transactionCode = Cupom
            objJson.cpf = CPFCliente
            objJson.branch = Filial
            ' Uses local time with no UTC offset.
            objJson.dateTime = Now.ToString("yyyy-MM-ddTHH:mm:ss")

            ' Returns one row per item of the coupon that is not cancelled and has status 0.
            ' vlrtotal is unit × quantity minus the item discount, and retro discounts are summed
            ' per item through a left join. For example, quantity 2 at 10.00 with discount 1.00
            ' gives vlrtotal 19.00.
            strsql = "select ic.nitem, ic.nome_s, ic.cod_red, ic.quantidade, ic.vlrunitario, ic.desconto,((ic.vlrunitario * ic.quantidade)-ic.desconto) as vlrtotal, sum(id.vlrdesc) as vlrdesc, ic.caixa, "
            strsql = strsql & "ic.serie, ic.data from itenscfe ic "
            strsql = strsql & "left join itensdescretro id on ic.nitem = id.nitem and ic.nrv = id.nrv and ic.data = id.data and ic.serie = id.serie "
            strsql = strsql & "and ic.caixa = id.caixa where ic.cancelado = 0 and ic.statuscupom = 0 and ic.nrv = " & Cupom
            ' Zero or non-date filters are left out, so a coupon number shared by several
            ' registers, series or dates returns all their items.
            If lCaixa > 0 Then strsql = strsql & " And ic.caixa = " & lCaixa
            If lSerie > 0 Then strsql = strsql & " And ic.serie = " & lSerie
            ' The date must pass IsDate, and any quotes in it are doubled before it goes into the
            ' SQL literal.
            If IsDate(sData) Then strsql = strsql & " And ic.data = '" & Replace(sData, "'", "''") & "'"
            strsql = strsql & " group by ic.nitem order by ic.nitem"
            objitens = clsPlugin.ExecutarSQL_CFe(strsql)
            Try
            While objitens.Read
                objProducts = New LstProducts()
                objProducts.id = objitens("cod_red")
                objProducts.description = objitens("nome_s")
                ' en-US N2 always gives a dot decimal and a comma thousands separator, so 1234.5
                ' becomes 1,234.50 whatever the machine culture is.
                objProducts.quantity = String.Format(CultureInfo.GetCultureInfo("en-US"), "{0:N2}", objitens("quantidade"))
                objProducts.price = String.Format(CultureInfo.GetCultureInfo("en-US"), "{0:N2}", objitens("vlrunitario"))
                ' A NULL vlrdesc means no retro-discount row matched the item. Otherwise the sum
                ' is subtracted, so 19.00 with 4.00 sends 15.00.
                If IsDBNull(objitens("vlrdesc")) Then
                    objProducts.value = String.Format(CultureInfo.GetCultureInfo("en-US"), "{0:N2}", objitens("vlrtotal"))
                Else
                    objProducts.value = String.Format(CultureInfo.GetCultureInfo("en-US"), "{0:N2}", objitens("vlrtotal") - objitens("vlrdesc"))
                End If
                objJson.products.Add(objProducts)
            End While
            Finally
                ' Closes the reader even when mapping a row throws. That exception then propagates
                ' to the caller, because this part sits outside the method's error handling.
                objitens.Close()
            End Try
        Else
            objJson = New LecuponDelTransaction
            objJson.transactionCode = Cupom
            objJson.cpf = CPFCliente
            objJson.branch = Filial
            objJson.dateTime = Now.ToString("yyyy-MM-ddTHH:mm:ss")
        End If
        Try
            Dim jsonData As String = JsonConvert.SerializeObject(objJson)
            Dim postBytes = System.Text.Encoding.UTF8.GetBytes(jsonData)
            ' Both transaction shapes go to the same endpoint, and only the verb from Metodo tells
            ' them apart.
            Dim uri As String = Me.Str_URLBase & "united/v1/purchases"
            Dim retorno As String
            Dim urlRequest As New Uri(uri)

            CriarLog("Lecupon URi: " & uri, "ClsLecupon", "Lecupon_RegistraVenda", False, False, False)
            CriarLog("Lecupon JsonData: " & jsonData, "ClsLecupon", "Lecupon_RegistraVenda", False, False, False)

            ' RetornoWS is passed by reference and its resulting value is copied into the log's
            ' retorno field below.
            retorno = WRequest(urlRequest, postBytes, "application/json", Metodo, Me.Str_Authorization, RetornoWS)

            objgravar_log.nome_integracao = "LECUPON"
            objgravar_log.data = Date.Now.ToString("yyyy-MM-dd")
            objgravar_log.hora = Date.Now.ToShortTimeString
            objgravar_log.filial = Filial
            objgravar_log.url = uri
            objgravar_log.origem = "ZenbeZo"
            objgravar_log.id_origem = lCaixa.ToString
            objgravar_log.retorno = RetornoWS

            ' The request body is kept in the log only when the reply is empty, "null" or an error.
            If retorno = "" Or retorno = "null" Or Left(retorno, 5) = "Erro:" Then
                objSerialize.NullValueHandling = NullValueHandling.Ignore
                objgravar_log.payload = jsonData
            Else
                objgravar_log.payload = ""
            End If

            ' The log result is ignored: a blank host returns False without a request, and the
            ' method's own result depends only on retorno.
            objgravar_log.Gravar_Log(objRetorno_Log)

            If retorno = "" Or retorno = "null" Or Left(retorno, 5) = "Erro:" Then
                Return False
            Else
                Return True
            End If
        Catch ex As WebException
            ' WebException is caught first so that the network status is included in RetLecupon.
            RetLecupon = ex.Message & "//" & ex.Status
            Return False
        Catch ex As Exception
            RetLecupon = ex.Message & "//" & ex.StackTrace
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends the product to the caller's transaction and always returns True.
    ''' </summary>
    Public Function Lecupon_AddProduct(ByRef Transaction As LecuponTransaction, Product As LstProducts) As Boolean
        Transaction.products.Add(Product)
        Return True
    End Function
#End Region

End Class
