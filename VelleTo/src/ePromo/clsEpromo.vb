' Talks to a promotions REST service for a point-of-sale. It fetches the promotions a customer may
' use and matches them against the local product database, posts and deletes sales, and obtains an
' access token. Every outbound call from the Epromo_ and ListaEPromo methods goes through
' EnviaRequisicao. It picks headers by integration name, serializes a POST body and hands back the
' response text and HTTP status by reference. GerarVendaEpromo builds a sale payload from local
' tables and Epromo_EnviarVenda posts it. Epromo_EnviarVenda_Pendente walks the pending rows of
' the integracao table, gets a token once, sends each sale and writes the outcome back. Most
' failures are logged through mdlGeral.CriarLog and returned as False or Nothing rather than
' thrown.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Net.Security
Imports Newtonsoft.Json

Namespace ePromo
''' <summary>
''' ComClass exposes the public methods to COM callers, which receive results through the ByRef
''' Object parameters.
''' </summary>
<ComClass()>
Public Class clsEpromo


    ''' <summary>
    ''' Returns True when the text deserializes into retEpromo without an exception and False
    ''' otherwise; the resulting object is discarded, so only parseability is checked.
    ''' </summary>
    Public Function TesteJson(ByVal json As String) As Boolean
        Try
            Dim obj As retEpromo = JsonConvert.DeserializeObject(Of retEpromo)(json)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets the promotions offered to a customer and looks up each promotion barcode in plu.db3.
    ''' For each match it computes a discount percentage against the local price and appends the
    ''' promotion to oCol. RetornoPromo receives the parsed response. The return value only says
    ''' whether an exception escaped, not whether the HTTP call succeeded; errors on a single item
    ''' are logged and that item is skipped.
    ''' </summary>
    Public Function ListaEPromo(ByVal NomeIntegracao As String, ByVal CnpjEmpresa As String, ByVal iFilial As Integer, ByVal Caixa As Integer, ByVal CPFConsumidor As String, ByVal Token As String, ByVal urlBase As String, ByRef oCol As Object, ByRef RetornoPromo As Object) As Boolean
        Dim oDal As New ClsDAL
        Dim rCEstoq_Promo As SQLite.SQLiteDataReader = Nothing
        Dim RetIntegracao As Boolean
        Dim Promocao_rede As Boolean
        Dim oCmd As SQLite.SQLiteCommand = Nothing
        Dim oTrans As SQLite.SQLiteTransaction = Nothing
        Dim DescFixo As Boolean
        Dim NumStatusCode As Long = 0
        Dim dataPost As New Dictionary(Of String, String)
        Dim ejson As String = ""

        Dim retornoPost As String = ""
        Dim json As String
        Dim objLogIntegracao As New Integracao.Integracao_Logs
        Dim jsonSettings As New JsonSerializerSettings
        Dim sqlPlu As SQLite.SQLiteConnection = Nothing
        Dim iProduto As Integer = 0
        Dim dValor, dPerc, dPercCalc As Double
        Dim DescVarejo, DescPromocional As Double
        Dim CodBarras As String
        Dim EnderecoIntegracao As String
        Dim Retorno As Object

        Try
            ' EnviaRequisicao reads only the "Method" entry (the HTTP verb) and the "token" entry
            ' (the auth header value) from this dictionary.
            dataPost.Add("Method", "GET")
            dataPost.Add("Filial", iFilial.ToString)
            dataPost.Add("token", Token)
            dataPost.Add("jsondata", "")


            ' CLUBEPETROEPROMO uses a query-string endpoint with customerCode and storeDocument;
            ' every other name uses the path form with the CNPJ and CPF as segments.
            If NomeIntegracao = "CLUBEPETROEPROMO" Then
                EnderecoIntegracao = urlBase + "customer/retrieve" + "?customerCode=" + CPFConsumidor + "&storeDocument=" + CnpjEmpresa
            Else
                EnderecoIntegracao = urlBase + "app/promocoes/empresas/" + CnpjEmpresa + "/disponiveis-por-cliente/" + CPFConsumidor
            End If

            ' ejson comes back filled on success and also on an HTTP error that carries a body; it
            ' is empty when no response body was read.
            RetIntegracao = EnviaRequisicao(NomeIntegracao, dataPost, ejson, EnderecoIntegracao, NumStatusCode)
            If RetIntegracao = False Then
                mdlGeral.CriarLog("Retorno e-Promo: " + ejson, "", "", False, False, False)
                RetornoPromo = New retEpromo
                ' On failure the error body is parsed as retEpromo and the HTTP status is
                ' attached, so the caller can read the service's message and code.
                RetornoPromo = JsonConvert.DeserializeObject(Of retEpromo)(ejson)
                RetornoPromo.StatusCode = NumStatusCode
            End If

            ' Processing runs whenever any body came back, even after a failed status; an error
            ' body without promocoes adds nothing below.
            If ejson.Trim <> "" Then

                mdlGeral.CriarLog("Retorno e-Promo API: " + ejson, "", "", False, False, False)

                ' oCol is created only when the caller passed Nothing, so an existing collection
                ' gets new items appended rather than replaced.
                If oCol Is Nothing Then oCol = New Collection
                ' The connection opened here is closed at the end of the block on the normal path
                ' and in the outer Catch when an exception escapes.
                sqlPlu = oDal.Iniciar_Conexao(mdlGeral.AppPath + "\plu.db3", 0)

                ' ejson is parsed again here, replacing whatever was assigned to RetornoPromo in
                ' the failure branch.
                RetornoPromo = JsonConvert.DeserializeObject(Of retEpromo)(ejson)
                dValor = 0
                dPerc = 0
                If RetornoPromo.promocoes Is Nothing = False Then
                    For Each objEpromo As Promocoes In RetornoPromo.promocoes
                        ' Promocao_rede decides below whether the product lookup matches the
                        ' barcode or the network code column.
                        Promocao_rede = objEpromo.promocaoDaRede

                        ' Each barcode of the promotion's product is tried separately. The same
                        ' objEpromo instance can be added to oCol several times under different
                        ' keys, and the fields changed below belong to that shared instance.
                        For Each objCodBarras As CodigoBarras In objEpromo.produto.codigoBarras
                            ' This per-barcode Try keeps one bad item from aborting the whole
                            ' list; its error is logged with the promotion id.
                            Try
                                DescFixo = False
                                ' The query returns codred, the retail price pr_varejo, and the
                                ' value of a local promotion for the same barcode and codred with
                                ' promo_CP = 0. The promotion's dataini..datafin range must
                                ' include today's local date, both ends inclusive. Because of the
                                ' left join, valor is NULL when no such promotion exists.
                                mdlGeral.cSql = "select codred, pr_varejo, pp.valor from produtos p "
                                mdlGeral.cSql = mdlGeral.cSql + "left join produtospromocao pp on pp.codigo_barra = p.codigo and "
                                mdlGeral.cSql = mdlGeral.cSql + "pp.codigo = p.codred and date('now','localtime') >= pp.dataini "
                                mdlGeral.cSql = mdlGeral.cSql + "and date('now','localtime')<= pp.datafin and pp.promo_CP = 0 where "
                                'se for promocao da rede verificar se é codigo de barras global ou codigo de barras da rede, 
                                'o campo es1_codrede armazena o código de barras/numero do produto na rede
                                If Promocao_rede Then
                                    'rotina antiga, verificando somente o codigo de barras global
                                    If objCodBarras.numeroGlobal Then
                                        ' Barcodes are left-padded with zeros to 14 characters to
                                        ' match p.codigo, e.g. a 13-digit code gains one leading
                                        ' "0"; single quotes are doubled for the SQL literal.
                                        mdlGeral.cSql = mdlGeral.cSql + "p.codigo = '" + objCodBarras.numero.PadLeft(14, "0").Replace("'", "''") + "'"
                                    Else
                                        'rotina nova devido a suporte para mais de um codigo de barras para uma mesma promoção da rede.
                                        'procura o código do produto que gerou a ficha do produto central
                                        'Se o produto central não tiver alguns dos códigos de produtos que foram cadastrados nos lojistas, a promoção não será vinculada, 
                                        'porém, a ficha poderá ser alterada posteriormente para ter o novo código de barras e usar a promoção
                                        mdlGeral.cSql = mdlGeral.cSql + "p.es1_codrede = '" + objEpromo.produto.codigoReferenciaErp.PadLeft(14, "0").Replace("'", "''") + "'"
                                    End If
                                Else
                                    ' A promotion that is not a network promotion always matches
                                    ' on the padded barcode, whatever numeroGlobal says.
                                    mdlGeral.cSql = mdlGeral.cSql + "p.codigo = '" + objCodBarras.numero.PadLeft(14, "0").Replace("'", "''") + "'"
                                End If

                                ' Only the first row of the result is used for each barcode.
                                rCEstoq_Promo = oDal.RetDataReader(mdlGeral.cSql, sqlPlu)
                                If rCEstoq_Promo.Read Then
                                    ' iProduto rises for every barcode found locally, including
                                    ' ones later skipped for having no discount, so the keys in
                                    ' oCol are ascending numbers that may have gaps.
                                    iProduto = iProduto + 1
                                    ' The promotion's codigoReferenciaErp is replaced with the
                                    ' local codred, converted through Val.
                                    objEpromo.produto.codigoReferenciaErp = Val(rCEstoq_Promo("codred"))
                                    'Faço esse teste pra verificar se o produto tem desconto ou não, se não tiver irei mandar o próprio valor do produto
                                    If IsDBNull(rCEstoq_Promo("valor")) Then
                                        ' dValor is the base price for the discount: the local
                                        ' promotional valor when it is positive, which also sets
                                        ' DescFixo, and otherwise pr_varejo.
                                        dValor = rCEstoq_Promo("pr_varejo")
                                    Else
                                        If CDbl(rCEstoq_Promo("valor")) > 0 Then
                                            dValor = rCEstoq_Promo("valor")
                                            DescFixo = True
                                        Else
                                            dValor = rCEstoq_Promo("pr_varejo")
                                        End If
                                    End If

                                    ' For EPROMO, a percentage is computed when the service's
                                    ' promotional price is below dValor and either a fixed local
                                    ' promotion exists or the service's precoVenda differs from
                                    ' dValor. Integration names handled by neither branch keep the
                                    ' percentualDesconto received from the service.
                                    If NomeIntegracao = "EPROMO" Then
                                        'Caso o preço do E-promo seja MENOR que o valor do CodRed e o desconto pertença á uma promoção da unidade modelo,
                                        'onde o CodRed é mandado com o preço pai
                                        'e o preço de Promoção com o preço da rede que é menor.
                                        'caso o desconto não exista, mande o preço de promoção sem desconto

                                        If (CDbl(mdlGeral.gVgPt(objEpromo.precoPromocao, True))) < dValor And (DescFixo Or (Not (CDbl(mdlGeral.gVgPt(objEpromo.precoVenda, True))) = dValor)) Then 'Aqui verifica se o desconto é promocional
                                            ' Example: precoPromocao 8.00 and dValor 10.00 give 8
                                            ' / 10 * 100 = 80.00, formatted to two decimals, so
                                            ' DescVarejo = 100 - 80 = 20 and the stored percentage
                                            ' is 20.00 after mdlGeral.gVgPt.
                                            DescVarejo = 100 - (Format(CDbl((mdlGeral.gVgPt(objEpromo.precoPromocao, True) / dValor) * 100), "#,##0.00"))
                                            DescPromocional = Format(DescVarejo, "#,##0.00")

                                            objEpromo.percentualDesconto = mdlGeral.gVgPt(DescPromocional, False)
                                            ' codigoFamiliaErp receives the local codred only when
                                            ' a percentage was computed.
                                            objEpromo.codigoFamiliaErp = rCEstoq_Promo("codred")
                                        Else
                                            ' When the local price is at or below the promotional
                                            ' price, the percentage is set to 0. If the
                                            ' promotional price is lower but the EPROMO condition
                                            ' above failed, the percentage received from the
                                            ' service is kept unchanged.
                                            If dValor <= (CDbl(mdlGeral.gVgPt(objEpromo.precoPromocao, True))) Then
                                                objEpromo.percentualDesconto = 0
                                            End If
                                        End If
                                    ElseIf (NomeIntegracao = "IDEVER_EPROMO") Or (NomeIntegracao = "REGEX") Or (NomeIntegracao = "CLUBEPETRO") Then
                                        'para idever e outras integrações de promoções sem valor fixo 
                                        If (CDbl(mdlGeral.gVgPt(objEpromo.precoPromocao, True))) < dValor Then
                                            ' Same percentage calculation as the EPROMO branch,
                                            ' but with no DescFixo or precoVenda test; e.g. 9.00
                                            ' against 12.00 gives 75.00, so 25.00.
                                            DescVarejo = 100 - (Format(CDbl((mdlGeral.gVgPt(objEpromo.precoPromocao, True) / dValor) * 100), "#,##0.00"))
                                            DescPromocional = Format(DescVarejo, "#,##0.00")

                                            objEpromo.percentualDesconto = mdlGeral.gVgPt(DescPromocional, False)
                                            objEpromo.codigoFamiliaErp = rCEstoq_Promo("codred")
                                        Else
                                            If dValor <= (CDbl(mdlGeral.gVgPt(objEpromo.precoPromocao, True))) Then
                                                objEpromo.percentualDesconto = 0
                                            End If

                                        End If
                                    End If

                                    ' Only promotions whose percentualDesconto is not Nothing are
                                    ' added, keyed by the current iProduto as text.
                                    If (Not objEpromo.percentualDesconto = Nothing) Then  'Somente insere se houver preço promocional
                                        oCol.Add(objEpromo, iProduto.ToString)
                                    End If


                                End If
                                ' The reader is closed for each barcode; the Catch closes it too
                                ' if an exception left it open.
                                rCEstoq_Promo.Close()
                            Catch ex As Exception
                                mdlGeral.CriarLog("Um erro foi encontrado ao processar o item (" + objEpromo.id + "): " + ex.Message + " / " + ex.StackTrace, "", "", False, False, False)
                                If rCEstoq_Promo IsNot Nothing AndAlso Not rCEstoq_Promo.IsClosed Then rCEstoq_Promo.Close()
                            End Try
                        Next
                    Next
                End If
                ' The product database connection is released once every promotion has been
                ' processed.
                oDal.Fechar_Conexao(sqlPlu)

            End If
            ' True here means no exception escaped; callers must look at RetornoPromo and oCol for
            ' the actual outcome.
            ListaEPromo = True
        Catch ex As Exception
            mdlGeral.CriarLog("Erro ao tentar conectar ao e-Promo: " + ex.Message + " / " + ex.StackTrace, "", "", False, False, False)
            If sqlPlu IsNot Nothing Then oDal.Fechar_Conexao(sqlPlu)
            ListaEPromo = False
        End Try
    End Function

    ''' <summary>
    ''' Sends a DELETE for a sale identified by CNPJ, register number and NRV, then writes an
    ''' Integracao_Logs record with the response and a status of "1" or "0". It returns
    ''' EnviaRequisicao's result, or False if an exception occurs.
    ''' </summary>
    Public Function Epromo_DeleteVenda(ByVal NomeIntegracao As String, ByVal Token As String, ByVal urlBase As String, ByVal NRV As Long, ByVal Caixa As Integer, ByVal cnpjEmpresa As String, ByVal Filial As Integer) As Boolean
        Dim dataPost As New Dictionary(Of String, String)
        Dim ejson = ""

        Dim dataPostEpromo = Nothing
        Dim NumStatusCode As Long = 0


        Dim oCmd As SQLite.SQLiteCommand = Nothing
        Dim oTrans As SQLite.SQLiteTransaction
        Dim objLogIntegracao As New Integracao.Integracao_Logs
        Dim objToken As New clsToken

        Dim jsonSettings As New JsonSerializerSettings
        Dim RetIntegracao As Boolean
        Dim objRetorno = Nothing
        Dim EnderecoIntegracao As String

        Try
            ' No body is written for DELETE, since EnviaRequisicao serializes a body only for
            ' POST.
            dataPost.Add("Method", "DELETE")
            dataPost.Add("token", Token)
            dataPost.Add("jsondata", "")

            ' The IDEVER_EPROMO path lacks the "vendas/" prefix. For any other name no address is
            ' assigned, and WebRequest.Create then throws; EnviaRequisicao logs this and returns
            ' False.
            If (NomeIntegracao = "EPROMO") Or (NomeIntegracao = "REGEX") Or (NomeIntegracao = "CLUBEPETRO") Then
                EnderecoIntegracao = urlBase + "vendas/pdv-etl/empresas/" + cnpjEmpresa + "/caixa/" + Caixa.ToString + "/cupom/" + NRV.ToString
            ElseIf NomeIntegracao = "IDEVER_EPROMO" Then
                EnderecoIntegracao = urlBase + "pdv-etl/empresas/" + cnpjEmpresa + "/caixa/" + Caixa.ToString + "/cupom/" + NRV.ToString
            End If

            ' Only whether a token was supplied is logged, never its value.
            mdlGeral.CriarLog("Token e-Promo: " + If(String.IsNullOrEmpty(Token), "(vazio)", "(informado)"), "clsEpromo", "Epromo_DeleteVenda", False, False, False)

            RetIntegracao = EnviaRequisicao(NomeIntegracao, dataPost, ejson, EnderecoIntegracao, NumStatusCode, dataPostEpromo)
            If RetIntegracao = False Then
                mdlGeral.CriarLog("Retorno e-Promo: " + ejson, "", "", False, False, False)
                ' The error body is rewritten with StatusCode added, so the log record below
                ' stores the HTTP status alongside the service message.
                objRetorno = JsonConvert.DeserializeObject(Of retEpromo)(ejson)
                objRetorno.StatusCode = NumStatusCode
                ejson = JsonConvert.SerializeObject(objRetorno)
            End If

            ' The log record stores the integration, local date and time, branch, URL, register
            ' and the raw or rewritten response.
            objLogIntegracao.nome_integracao = NomeIntegracao
            objLogIntegracao.data = Date.Now.ToString("yyyy-MM-dd")
            objLogIntegracao.hora = Date.Now.ToShortTimeString
            objLogIntegracao.filial = Filial
            objLogIntegracao.url = EnderecoIntegracao
            objLogIntegracao.origem = "ZenbeZo"
            objLogIntegracao.id_origem = "Caixa: " + Caixa.ToString
            objLogIntegracao.retorno = ejson
            ' The payload is the serialization of a clsToken with no fields assigned in this
            ' method.
            objLogIntegracao.payload = JsonConvert.SerializeObject(objToken, jsonSettings)

            If RetIntegracao = False Then
                jsonSettings.NullValueHandling = NullValueHandling.Ignore
                objLogIntegracao.status = "0"
            Else
                objLogIntegracao.status = "1"
            End If

            ' The log record is written on both outcomes, after status is set to "1" for success
            ' or "0" for failure.
            objLogIntegracao.Gravar_Log()

            Return RetIntegracao
        Catch ex As Exception
            mdlGeral.CriarLog("Erro ao tentar gravar a venda e-Promo: " + ex.Message, "clsEpromo", "Epromo_DeleteVenda", False, False, False)
            Return False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Builds the sale payload with GerarVendaEpromo and POSTs it. NumStatusCode receives the HTTP
    ''' status whenever EnviaRequisicao obtains one. When no payload can be built, no request is
    ''' made and the function ends without a Return, yielding the default False.
    ''' </summary>
    Public Function Epromo_EnviarVenda(ByVal NomeIntegracao As String, ByVal Token As String, ByVal urlBase As String, ByVal NRV As Long, ByVal Caixa As Integer, ByVal cnpjEmpresa As String, ByVal Filial As Integer, ByRef objRetLogs As Object, ByRef NumStatusCode As Long _
                                       , ByVal DataMov As Date, Optional ByVal id_Logs As Long = 0) As Boolean

        Dim dataPost As New Dictionary(Of String, String)
        Dim ejson = ""

        Dim dataPostEpromo = Nothing
        Dim RetIntegracao As Boolean = False

        Dim oCmd As SQLite.SQLiteCommand = Nothing
        Dim oTrans As SQLite.SQLiteTransaction
        Dim objLogIntegracao As New Integracao.Integracao_Logs

        Dim jsonSettings As New JsonSerializerSettings
        Dim objRetorno
        Dim EnderecoIntegracao As String

        Try
            ' Nothing here means the header query found no sale row, or the payload could not be
            ' built.
            dataPostEpromo = GerarVendaEpromo(NRV, Caixa, cnpjEmpresa, DataMov, NomeIntegracao)

            If dataPostEpromo Is Nothing = False Then
                dataPost.Add("Method", "POST")
                dataPost.Add("token", Token)
                dataPost.Add("jsondata", "")
                ' The sale-posting path depends on the integration name; names not listed leave
                ' the address unassigned and the request fails.
                If (NomeIntegracao = "EPROMO") Or (NomeIntegracao = "REGEX") Then
                    EnderecoIntegracao = urlBase + "vendas/pdv-etl"
                ElseIf (NomeIntegracao = "IDEVER_EPROMO") Then
                    EnderecoIntegracao = urlBase + "pdv-etl"
                ElseIf (NomeIntegracao = "CLUBEPETROEPROMO") Then
                    EnderecoIntegracao = urlBase + "register-sale/sales/register"
                End If

                mdlGeral.CriarLog("Enviar Venda", "clsEpromo", "Epromo_EnviarVenda", False, False, False)
                ' dataPostEpromo, the VendaPDV object, is serialized to JSON by EnviaRequisicao as
                ' the POST body.
                RetIntegracao = EnviaRequisicao(NomeIntegracao, dataPost, ejson, EnderecoIntegracao, NumStatusCode, dataPostEpromo)
                If RetIntegracao = False Then
                    mdlGeral.CriarLog("Retorno e-Promo: " + ejson, "", "", False, False, False)
                    ' The error body is re-serialized with StatusCode added; the rewritten text is
                    ' logged only through the failure log above.
                    objRetorno = JsonConvert.DeserializeObject(Of retEpromo)(ejson)
                    objRetorno.StatusCode = NumStatusCode
                    ejson = JsonConvert.SerializeObject(objRetorno)
                End If

                Return RetIntegracao
            End If
        Catch ex As Exception
            mdlGeral.CriarLog("Erro ao tentar gravar a venda e-Promo: " + ex.Message + " / " + ex.StackTrace, "clsEpromo", "Epromo_EnviarVenda", False, False, False)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' POSTs the login and password to the token endpoint and deserializes the response into
    ''' objRetorno. It then writes an Integracao_Logs record without the password. CLUBEPETROEPROMO
    ''' returns True at once and leaves objRetorno as the caller passed it.
    ''' </summary>
    Public Function Epromo_GetToken(ByVal NomeIntegracao As String, ByVal urlBase As String, ByVal cnpjEmpresa As String, ByVal login As String, ByVal senha As String, ByRef objRetorno As clsRetToken, Optional ByVal Caixa As Integer = 0, Optional ByVal Filial As Integer = 0) As Boolean
        Dim dataPost As New Dictionary(Of String, String)
        Dim ejson As String = ""
        Dim NumStatusCode As Long
        Dim RetIntegracao As Boolean

        Dim objLogIntegracao As New Integracao.Integracao_Logs
        Dim objToken As New clsToken
        Dim jsonSettings As New JsonSerializerSettings
        Dim EnderecoIntegracao As String
        Dim oCmd As SQLite.SQLiteCommand = Nothing
        Dim oTrans As SQLite.SQLiteTransaction

        Try
            dataPost.Add("Method", "POST")
            ' An empty token makes EnviaRequisicao add the Linear-CodigoAcesso header from the
            ' posted clsToken when the name is EPROMO.
            dataPost.Add("token", "")
            dataPost.Add("jsondata", "")

            ' The comparison is upper-cased here, so any casing of CLUBEPETROEPROMO skips the
            ' token request.
            If NomeIntegracao.ToUpper = "CLUBEPETROEPROMO" Then
                Return True
            End If
            objToken.codigoAcesso = login
            objToken.senhaAcesso = senha

            EnderecoIntegracao = urlBase + "seguranca/autenticacao/token-api"

            RetIntegracao = EnviaRequisicao(NomeIntegracao, dataPost, ejson, EnderecoIntegracao, NumStatusCode, objToken)
            ' The response is deserialized even on failure, so the caller can read whatever
            ' content the service returned.
            objRetorno = JsonConvert.DeserializeObject(Of clsRetToken)(ejson)
            If RetIntegracao Then
                ' Only whether a token came back is logged, never the token itself.
                mdlGeral.CriarLog("Token: " + If(String.IsNullOrEmpty(objRetorno.content.token), "(vazio)", "(obtido)"), "clsEpromo", "Epromo_GetToken", False, False, False)
            End If

            objLogIntegracao.nome_integracao = NomeIntegracao
            objLogIntegracao.data = Date.Now.ToString("yyyy-MM-dd")
            objLogIntegracao.hora = Date.Now.ToShortTimeString
            objLogIntegracao.filial = Filial
            objLogIntegracao.url = EnderecoIntegracao
            objLogIntegracao.origem = "ZenbeZo"
            objLogIntegracao.id_origem = "Caixa: " + Caixa.ToString + "/Token"
            objLogIntegracao.retorno = ejson
            ' The password is cleared before the clsToken is serialized into the log payload, so
            ' the log keeps the login only.
            objToken.senhaAcesso = Nothing
            objLogIntegracao.payload = JsonConvert.SerializeObject(objToken, jsonSettings)

            If RetIntegracao = False Then
                jsonSettings.NullValueHandling = NullValueHandling.Ignore
                objLogIntegracao.status = "0"
            Else
                objLogIntegracao.status = "1"
            End If

            ' A log record is written whether the token request succeeded or not.
            objLogIntegracao.Gravar_Log()

            Return RetIntegracao

        Catch ex As Exception
            mdlGeral.CriarLog("Erro ao Gerar Token: " + ex.Message, "clsEpromo", "Epromo_GetToken", False, False, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Performs the HTTP call. Retorno receives the body on success and also on an HTTP error that
    ''' carries a body; otherwise it is set to "". NumStatusCode is set to 200 on OK, to the
    ''' server's status on a protocol error with a status, and is left unchanged otherwise. Only
    ''' status 200 returns True.
    ''' </summary>
    Private Function EnviaRequisicao(ByVal NomeIntegracao As String, ByVal data As Dictionary(Of String, String), ByRef Retorno As String, ByVal urlCompleta As String, ByRef NumStatusCode As Long, Optional ByVal objPost As Object = Nothing) As Boolean
        Dim requisicaoWeb As HttpWebRequest
        Dim requestWriter As Stream
        Dim cookies As New CookieContainer
        Dim json As String

        Try
            ' Both settings are process-wide and affect every later HttpWebRequest in the process.
            ' The callback accepts a certificate only when no SSL policy errors are reported, and
            ' only TLS 1.2 is enabled.
            ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificado, cadeia, errosPolitica) errosPolitica = SslPolicyErrors.None
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            requisicaoWeb = WebRequest.Create(urlCompleta)
            requisicaoWeb.Method = data("Method").ToString
            requisicaoWeb.ContentType = "application/json"
            mdlGeral.CriarLog("Url iDever: " & urlCompleta, "", "", False, False, False)

            ' The auth header is chosen by integration name: Authorization for EPROMO and REGEX,
            ' X-Token for IDEVER_EPROMO, api_key for CLUBEPETROEPROMO; other names send no auth
            ' header.
            If NomeIntegracao = "EPROMO" Then
                Try
                    Dim version As FileVersionInfo

                    ' The user agent carries the file version of Driver.dll; if reading it fails,
                    ' the request goes out with the default user agent.
                    version = FileVersionInfo.GetVersionInfo(mdlGeral.AppPath + "\Driver.dll")
                    requisicaoWeb.UserAgent = "ZenbeZo/" & version.FileVersion
                Catch ex As Exception

                End Try

                requisicaoWeb.Headers.Add("Authorization", data("token"))

                If data("token").ToString = "" Then
                    ' With an empty token, objPost must expose codigoAcesso through late binding,
                    ' as the clsToken passed by Epromo_GetToken does.
                    requisicaoWeb.Headers.Add("Linear-CodigoAcesso", objPost.codigoAcesso)
                End If
            ElseIf NomeIntegracao = "IDEVER_EPROMO" Then
                requisicaoWeb.Headers.Add("X-Token", data("token"))
            ElseIf NomeIntegracao = "REGEX" Then
                requisicaoWeb.Headers.Add("Authorization", data("token"))
            ElseIf NomeIntegracao = "CLUBEPETROEPROMO" Then
                requisicaoWeb.Headers.Add("api_key", data("token"))
            End If

            requisicaoWeb.CookieContainer = cookies
            ' A 20000 ms timeout, i.e. 20 seconds, applies to the request.
            requisicaoWeb.Timeout = 20000

            Select Case data("Method")
                Case "POST"
                    ' Only POST gets a body. clsToken bodies carry senhaAcesso and are not written
                    ' to the log; other bodies are.
                    json = JsonConvert.SerializeObject(objPost)
                    Dim dataBytes = System.Text.Encoding.UTF8.GetBytes(json)
                    If Not TypeOf objPost Is clsToken Then
                        mdlGeral.CriarLog("Json:  " & json, "", "", False, False, False)
                    End If
                    ' ContentLength must be set before GetRequestStream, which opens the
                    ' connection for writing.
                    requisicaoWeb.ContentLength = dataBytes.Length
                    requestWriter = requisicaoWeb.GetRequestStream()
                    requestWriter.Write(dataBytes, 0, dataBytes.Length)
                    requestWriter.Close()
                Case "DELETE"
                Case "GET"
            End Select
            mdlGeral.CriarLog("requisicaoWeb: " & requisicaoWeb.RequestUri.ToString(), "", "", False, False, False)
            ' GetResponse throws a WebException for error statuses, which is handled below; the
            ' Else branch is reached only for non-200 statuses that do not throw.
            Using webResponse As HttpWebResponse = requisicaoWeb.GetResponse
                mdlGeral.CriarLog("Conseguiu retorno", "", "", False, False, False)
                Dim responseStream As Stream = webResponse.GetResponseStream
                Dim responseReader1 As New StreamReader(responseStream)
                Dim Retorno1 = responseReader1.ReadToEnd
                responseStream.Close()
                Retorno = Retorno1
                Try
                    mdlGeral.CriarLog("Retorno Requisição e-Promo: " + CType(webResponse.StatusCode, String) + " - " + webResponse.StatusDescription, "", "", False, False, False)
                Catch ex As Exception
                    mdlGeral.CriarLog("Não foi possível gravar o status de retorno.", "clsEpromo", "EnviaRequiscao", False, True, False)
                End Try
                If webResponse.StatusCode = HttpStatusCode.OK Then
                    NumStatusCode = Convert.ToInt64(webResponse.StatusCode)
                    Return True
                Else
                    Return False
                End If
            End Using

        Catch ex As WebException
            ' ContentLength is -1 when the length is unknown, which still passes this test; a
            ' zero-length error response takes the Else branch and leaves Retorno empty.
            If ex.Response IsNot Nothing AndAlso ex.Response.ContentLength <> 0 Then
                Using responseStream = ex.Response.GetResponseStream
                    Using responseReader As New StreamReader(responseStream)
                        Retorno = responseReader.ReadToEnd()
                        ' NumStatusCode is taken from the server only for a protocol error with a
                        ' positive status; connection or timeout failures leave it unchanged.
                        Dim StatusCode As Integer = CType(ex.Response, HttpWebResponse).StatusCode
                        If ex.Status = WebExceptionStatus.ProtocolError And StatusCode > 0 Then
                            NumStatusCode = StatusCode
                        End If
                        mdlGeral.CriarLog("Erro: " + ex.Message + " - " + Retorno, "clsEpromo", "EnviaRequisicao", False, False, False)

                        Return False
                    End Using
                End Using
            Else
                mdlGeral.CriarLog("Erro: " + ex.Message, "clsEpromo", "EnviaRequisicao", False, False, False)
                Retorno = ""
                Return False
            End If
        Catch ex As Exception
            ' Any other exception, such as an invalid URL, is logged with its stack trace and
            ' reported as False with an empty Retorno.
            mdlGeral.CriarLog("Erro: " + ex.Message + vbCrLf + ex.StackTrace, "clsEpromo", "EnviaRequisicao", False, False, False)
            Retorno = ""
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a request with an optional X-Token header and a raw byte body for POST and DELETE, and
    ''' returns the response text. On a WebException it logs the error, returns "" and puts the
    ''' numeric WebExceptionStatus, not the HTTP code, in statusCode. Other exceptions are logged
    ''' and rethrown.
    ''' </summary>
    Public Function SendRequest(ByVal uri As Uri _
                                , ByVal jsonDataBytes As Byte() _
                                , ByVal contentType As String _
                                 , ByVal method As String _
                                , Optional ByVal Str_Authorization As String = "" _
                                 , Optional ByRef statusCode As Integer = 0) As String

        Dim TimeOutWS As Integer
        Dim RetWebRequest As String = ""

        Try
            Dim request As WebRequest = WebRequest.Create(uri)
            request.ContentType = contentType
            request.Method = method
            ' The default "" sends no auth header; PreAuthenticate is enabled only when a token is
            ' given.
            If Str_Authorization.Trim <> "" Then
                request.PreAuthenticate = True
                request.Headers.Add("X-Token", Str_Authorization)
            End If

            TimeOutWS = 20000
            request.Timeout = TimeOutWS
            Dim requestStream As Stream

            ' The verb is matched case-insensitively, and jsonDataBytes must not be Nothing for
            ' POST or DELETE.
            Select Case UCase(method)
                Case "POST", "DELETE"
                    request.ContentLength = jsonDataBytes.Length

                    requestStream = request.GetRequestStream()
                    requestStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                    requestStream.Close()
                Case "GET"
            End Select

            ' The response object itself is not kept; only its stream is read and closed.
            Dim responseStream As Stream = request.GetResponse().GetResponseStream()
            request = Nothing

            Dim responseReader As StreamReader = New StreamReader(responseStream)

            RetWebRequest = responseReader.ReadToEnd
            responseReader.Close()
            responseStream.Close()
            Return RetWebRequest
        Catch ex As WebException
            mdlGeral.CriarLog("Erro WebException: " & ex.Message & " // " & ex.StackTrace, "mdlGeral", "SendRequest", True, False, False)
            mdlGeral.CriarLog(ex.Message & " - Status: " & ex.Status & " no endereço: " & uri.ToString(), "", "", False, False, False)
            ' statusCode receives the transport status enum value, e.g. for a timeout or
            ' name-resolution failure, not the HTTP status code.
            statusCode = Convert.ToInt32(ex.Status)
        Catch ex As Exception
            mdlGeral.CriarLog("Erro: " & ex.Message & " // " & ex.StackTrace, "mdlGeral", "SendRequest", True, False, False)
            Throw
        End Try
        Return RetWebRequest
    End Function

    ''' <summary>
    ''' Builds a VendaPDV from one sale, matched by NRV, register and date, out of itenscfe,
    ''' itensdescretro, mpcfe and integracao. It fills a header, an item list and a payment list. It
    ''' returns Nothing when the header query yields no row, when CNPJEmpresa is Nothing, or on an
    ''' exception in the header part. Failures in the item or payment parts are logged and leave
    ''' those lists partial.
    ''' </summary>
    Public Function GerarVendaEpromo(ByVal NRV As Long, ByVal Caixa As Integer, ByVal CNPJEmpresa As String, ByVal DataMov As Date _
                                     , Optional ByVal NomeIntegracao As String = "EPROMO") As Object
        Dim obj As New VendaPDV
        Dim oDal As New ClsDAL
        Dim msgerro = ""
        Dim Nitem As Integer = 0
        Dim total As Decimal
        Dim KEY As String = ""
        Try
            ' The header query returns a single row (limit 1) whose aggregate subqueries all
            ' filter on the same nrv, caixa and date.
            mdlGeral.cSql = "select e.cpfconsumidor, "
            mdlGeral.cSql = mdlGeral.cSql & "(select count(i.nitem) from itenscfe i where nrv=" & NRV & " and caixa = " & Caixa & " and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as qtditem, "
            mdlGeral.cSql = mdlGeral.cSql & "(select sum(i.vlrunitario * quantidade) from itenscfe i where  nrv=" & NRV & " and caixa = " & Caixa & " and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as totalbruto, "
            mdlGeral.cSql = mdlGeral.cSql & "(select sum(i.desconto)from itenscfe i where nrv=" & NRV & " and caixa = " & Caixa & " and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as totaldescmanual, "
            mdlGeral.cSql = mdlGeral.cSql & "(select sum(vlracrescimo) from itenscfe i where nrv=" & NRV & " and caixa = " & Caixa & " and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as vlracrescimo,"
            ' qtddescepromo counts applied itensdescretro rows with tipodesc 7, while qtdoutrodesc
            ' counts all applied rows for the sale, those included. The value sums split the same
            ' way: vlrdescrpromo for tipodesc 7 and vlroutrosdesc for every other tipodesc.
            mdlGeral.cSql = mdlGeral.cSql & "(select count(itensdescretro.nitem) from itensdescretro where aplicar_desc = 1 and nrv=" & NRV & " and caixa = " & Caixa & " and tipodesc=7 and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as qtddescepromo, "
            mdlGeral.cSql = mdlGeral.cSql & "(select count(itensdescretro.nitem) from itensdescretro where aplicar_desc = 1 and nrv=" & NRV & " and caixa = " & Caixa & " and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as qtdoutrodesc, "
            mdlGeral.cSql = mdlGeral.cSql & "(select sum(itensdescretro.vlrdesc) from itensdescretro where aplicar_desc = 1 and nrv=" & NRV & " and caixa = " & Caixa & " and tipodesc=7 and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as vlrdescrpromo,  "
            mdlGeral.cSql = mdlGeral.cSql & "(select sum(itensdescretro.vlrdesc) from itensdescretro where aplicar_desc = 1 and nrv=" & NRV & " and caixa = " & Caixa & " and tipodesc<>7 and data = '" & DataMov.ToString("yyyy-MM-dd") & "') as vlroutrosdesc, "
            mdlGeral.cSql += "d.data, d.hora, d.opr "
            mdlGeral.cSql += "From itenscfe d "
            ' For EPROMO the inner join needs an integracao row for the sale, or no header row
            ' comes back and Nothing is returned. Other names use a left join, where a missing row
            ' gives an empty cpfCliente.
            If Not NomeIntegracao.ToUpper = "EPROMO" Then
                mdlGeral.cSql += "left outer join integracao e on e.nrv = d.nrv and e.caixa = d.caixa "
            Else
                mdlGeral.cSql += "inner join integracao e on e.nrv = d.nrv and e.caixa = d.caixa "
            End If

            mdlGeral.cSql = mdlGeral.cSql & "where d.nrv =" & NRV & " and d.caixa = " & Caixa & " and d.data = '" & DataMov.ToString("yyyy-MM-dd") & "' limit 1"

            Dim total_Venda As Decimal
            Dim qtditem As Decimal
            Dim totaldescexc As Decimal
            Dim dtTable As DataTable = oDal.ExecutaQueryDT(mdlGeral.cSql, "")
            For Each dtRow As DataRow In dtTable.Rows
                obj.cnpjEmpresa = CNPJEmpresa
                obj.cpfCliente = dtRow("cpfconsumidor").ToString
                obj.dataVenda = dtRow("Data").ToString
                ' hora is read as text and its first 11 characters are dropped; a "yyyy-MM-dd
                ' HH:mm:ss" value leaves "HH:mm:ss", and a shorter string throws.
                obj.horaVenda = dtRow("hora").ToString.Substring(11)
                obj.numeroCupom = NRV
                obj.numeroCaixa = Caixa
                obj.operador = CType(dtRow("opr").ToString, Integer)
                obj.quantidadeItens = CType(dtRow("qtditem").ToString, Integer)
                obj.quantidadeItensComDescontoExclusivo = CType(dtRow("qtddescepromo").ToString, Integer)
                obj.quantidadeItensComDesconto = CType(dtRow("qtdoutrodesc").ToString, Integer)
                obj.totalBruto = Convert.ToDecimal(dtRow("totalbruto"))

                ' A SUM over no rows is NULL, which ToString turns into "", mapped here to 0.
                If dtRow("vlroutrosdesc").ToString = "" Then
                    total = 0
                Else
                    total = Convert.ToDecimal(dtRow("vlroutrosdesc").ToString)
                End If
                totaldescexc = CDec(mdlGeral.fgVerificaNulo(dtRow("vlrdescrpromo").ToString, 0))
                ' Example: vlrdescrpromo 2.00, vlroutrosdesc 1.50 and totaldescmanual 0.50 give
                ' totalDesconto 4.00; with totalBruto 50.00 and vlracrescimo 1.00, totalLiquido
                ' becomes 47.00.
                obj.totalDesconto = totaldescexc + total + Convert.ToDecimal(dtRow("totaldescmanual")) 'Combined value of fields below
                obj.totalDescontoExclusivo = totaldescexc  'From E-Promo
                obj.totalDescontoNaoExclusivo = total  'From E-Promo
                obj.totalOutrosDescontos = Convert.ToDecimal(dtRow("totaldescmanual")) 'Manual Discound from Cash Register
                obj.totalAcrescimos = Convert.ToDecimal(dtRow("vlracrescimo"))
                obj.totalLiquido = obj.totalBruto - obj.totalDesconto + obj.totalAcrescimos
            Next

            Try
                ' Per-item query: totaldesconto sums every itensdescretro row for the item, and
                ' temepromo counts its rows with tipodesc 7.
                mdlGeral.cSql = "select i.nitem, i.nome_s, 	i.cod_red, i.codigo, i.quantidade, i.vlrunitario, (i.vlrunitario * i.quantidade) as total, i.cancelado, i.desconto, "
                mdlGeral.cSql = mdlGeral.cSql + "(select sum(vlrdesc) from itensdescretro where nitem = i.nitem and nrv = i.nrv and caixa = i.caixa and codprod = i.cod_red and data = i.data) as totaldesconto, "
                mdlGeral.cSql = mdlGeral.cSql + "(select cast(count(nitem) as int) from itensdescretro where nrv = i.nrv and caixa = i.caixa and codprod = i.cod_red and tipodesc=7 and nitem = i.nitem and data = i.data) as temepromo "
                mdlGeral.cSql = mdlGeral.cSql + "From itenscfe i "
                mdlGeral.cSql = mdlGeral.cSql & "where i.nrv = " & NRV & " and i.caixa = " & Caixa & " and data = '" & DataMov.ToString("yyyy-MM-dd") & "'"

                dtTable = oDal.ExecutaQueryDT(mdlGeral.cSql, "")
                For Each dtRow As DataRow In dtTable.Rows
                    Dim objProdVenda As New ProdutoVenda
                    objProdVenda.descricaoVenda = dtRow("nome_s").ToString
                    ' cod_red is converted with CLng, so a non-numeric value throws and ends the
                    ' item loop through the Catch below.
                    objProdVenda.codigoReferenciaERP = CLng((dtRow("cod_red").ToString))
                    objProdVenda.codigoBarras = dtRow("codigo").ToString
                    objProdVenda.quantidade = Convert.ToDecimal(dtRow("quantidade"))
                    objProdVenda.precoUnitario = Convert.ToDecimal(dtRow("vlrunitario"))
                    If dtRow("totaldesconto").ToString = "" Then
                        total_Venda = 0
                    Else
                        total_Venda = Convert.ToDecimal(dtRow("totaldesconto").ToString)
                    End If

                    objProdVenda.totalDesconto = total_Venda  'Combined value from every type of discount
                    objProdVenda.total = Convert.ToDecimal(dtRow("total"))
                    ' Any non-zero temepromo count becomes True, e.g. 2 gives True and 0 gives
                    ' False.
                    objProdVenda.descontoExclusivo = Convert.ToBoolean(dtRow("temepromo"))
                    'Verificar se o desconto é de e-promo
                    If dtRow("cancelado") = 0 Then
                        ' Only a cancelado value of 0 marks the item as not cancelled; any other
                        ' value marks it cancelled.
                        objProdVenda.cancelado = False
                    Else
                        objProdVenda.cancelado = True
                    End If
                    obj.produtos.Add(objProdVenda)
                Next
            Catch ex As Exception
                mdlGeral.CriarLog("Erro ao gerar dados dos produtos: " + ex.Message + " // " + ex.StackTrace, "clsEpromo", "GerarVendaEpromo", False, False, False)
            End Try


            Try
                ' Each mpcfe row for the sale becomes one Finalizadoras entry with its amount,
                ' subtotal discount and surcharge.
                mdlGeral.cSql = "select nomefin, vlrmp, descsub, acrsub from mpcfe where  nrv = " & NRV & " and caixa = " & Caixa & " and data = '" & DataMov.ToString("yyyy-MM-dd") & "'"

                dtTable = oDal.ExecutaQueryDT(mdlGeral.cSql, "")
                For Each dtRow As DataRow In dtTable.Rows
                    Dim objFinaliz As New Finalizadoras
                    objFinaliz.descricao = dtRow("nomefin").ToString
                    objFinaliz.total = Convert.ToDecimal(dtRow("vlrmp"))
                    objFinaliz.desconto = Convert.ToDecimal(dtRow("descsub"))
                    objFinaliz.acrescimo = Convert.ToDecimal(dtRow("acrsub"))
                    obj.finalizadoras.Add(objFinaliz)
                Next
            Catch ex As Exception
                mdlGeral.CriarLog("Erro ao gerar dados das finalizadoras: " + ex.Message + " // " + ex.StackTrace, "clsEpromo", "GerarVendaEpromo", False, False, False)
            End Try

            ' cnpjEmpresa is set only inside the header loop, so it tells whether a header row was
            ' found.
            If obj.cnpjEmpresa Is Nothing = False Then
                Return obj
            Else
                Return Nothing
            End If

        Catch ex As Exception
            mdlGeral.CriarLog("Erro: " + ex.Message + " // " + ex.StackTrace, "clsEpromo", "GerarVendaEpromo", False, False, False)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Resends pending sales for one integration. parametros must hold the keys cnpjempresa, filial
    ''' and NomeIntegracao. The config row is read from nomeArquivoPLU, while pending rows with
    ''' STATUS 0 are read from the default database and updated in cfe.db3.
    ''' </summary>
    Public Sub Epromo_EnviarVenda_Pendente(ByVal parametros As Dictionary(Of String, String))
        Dim Filial As Integer
        Dim cnpjEmpresa As String
        Dim aToken As String = ""
        Dim urlBase As String
        Dim objRetToken As Object = Nothing
        Dim oDal As New ClsDAL
        Dim objRetEprLogs As Object = Nothing
        Dim id_Logs As Long
        Dim NumStatusCode As Long = 0


        Try

            cnpjEmpresa = parametros("cnpjempresa")
            Filial = Convert.ToInt32(parametros("filial"))
            Dim NomeIntegracao = parametros("NomeIntegracao")

            mdlGeral.cSql = "select * from integracao where nome_integracao = '" + Replace(NomeIntegracao, "'", "''") + "'"
            Dim dtTable As DataTable = oDal.ExecutaQueryDT(mdlGeral.cSql, mdlGeral.nomeArquivoPLU)

            ' Without a config row for the integration, nothing is sent.
            If dtTable.Rows.Count = 0 Then Exit Sub

            For Each dtRow As DataRow In dtTable.Rows
                ' A disabled config row ends the whole run, not just this iteration.
                If dtRow("habilitado") = 0 Then Exit Sub
                ' A trailing slash is ensured so the relative paths appended later form a valid
                ' address, e.g. a base ending in "api" becomes "api/".
                urlBase = IIf(Right(dtRow("base_url").ToString, 1) = "/", dtRow("base_url"), dtRow("base_url") & "/")

                ' The pending query filters on TIPO_INTEGRACAO and STATUS = 0, so sales recorded
                ' with a failed HTTP code are not selected again.
                mdlGeral.cSql = "select * from INTEGRACAO where STATUS = 0 and TIPO_INTEGRACAO = '" & Replace(NomeIntegracao, "'", "''") & "'"
                Dim dt_table As DataTable = oDal.ExecutaQueryDT(mdlGeral.cSql, "")

                For Each drRow1 As DataRow In dt_table.Rows
                    ' The token is requested only once, when the first pending row is reached, and
                    ' reused for the remaining rows.
                    If aToken = "" Then
                        Epromo_GetToken(NomeIntegracao, urlBase, cnpjEmpresa, dtRow("username").ToString, dtRow("PWD").ToString, objRetToken)
                        aToken = objRetToken.content.token
                    End If
                    NumStatusCode = 0
                    id_Logs = mdlGeral.fgVerificaNulo(drRow1("id_logs"), 0)
                    If Not aToken = "" Then
                        ' NRV and Caixa are passed as text and converted implicitly to Long and
                        ' Integer by the call.
                        Dim RetEnvio As Boolean = Epromo_EnviarVenda(NomeIntegracao, aToken, urlBase, drRow1("NRV").ToString, drRow1("Caixa").ToString, cnpjEmpresa, Filial, objRetEprLogs, NumStatusCode, drRow1("data"), drRow1("id_logs"))
                        If objRetEprLogs IsNot Nothing Then
                            id_Logs = mdlGeral.fgVerificaNulo(objRetEprLogs.id_transaction, 0)
                        End If
                        ' Success writes status 1. A failure writes the HTTP status, e.g. 400, or
                        ' 0 when none was obtained, so only the latter is retried on the next run.
                        If RetEnvio Then
                            'Update integration status as 1 when the sale was sent.
                            mdlGeral.cSql = "update integracao set status = 1, id_logs = " & id_Logs & " where nrv = " & drRow1("NRV").ToString & " and caixa = " & drRow1("Caixa").ToString & " and date(data) = '" & CDate(drRow1("data")).ToString("yyyy-MM-dd") & "'"
                        Else
                            mdlGeral.cSql = "update integracao set status = " & NumStatusCode & " , id_logs = " & id_Logs & " where nrv = " & drRow1("NRV").ToString & " and caixa = " & drRow1("Caixa").ToString & " and date(data) = '" & CDate(drRow1("data")).ToString("yyyy-MM-dd") & "'"
                        End If
                        ' The update is keyed by nrv, caixa and date(data) and runs against
                        ' cfe.db3 under AppPath.
                        oDal.ExecuteSQL(mdlGeral.cSql, mdlGeral.AppPath + "\cfe.db3", 0)
                    End If
                Next
            Next
        Catch ex As Exception
            mdlGeral.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsEpromo", "Epromo_EnviarVenda_Pendente", False, False, False)

        End Try

    End Sub


    ''' <summary>
    ''' Returns True while validoAte is still in the future and False once it is reached or passed.
    ''' The expiry is converted to local time and round-tripped through a "yyyy-MM-ddTHH:mm:ss"
    ''' string, which drops fractional seconds and the DateTime kind before comparing with Now.
    ''' Nothing here catches exceptions, so a missing or unparseable value throws to the caller.
    ''' </summary>
    Public Function Epromo_Valida_Token(ByVal objToken As clsRetToken) As Boolean
        Dim dataExp As Date
        Dim dataLoc As Date
        Dim dataLocSTR As String
        dataExp = Convert.ToDateTime(objToken.content.validoAte)
        ' ToLocalTime treats a value of Unspecified kind as UTC, so a validoAte without an offset
        ' is read as UTC.
        dataLoc = dataExp.ToLocalTime
        dataLocSTR = dataLoc.ToString("yyyy-MM-ddTHH:mm:ss")
        dataLoc = CDate(dataLocSTR)

        dataExp = Date.Now
        ' An expiry equal to the current time counts as expired.
        If dataLoc <= dataExp.ToLocalTime Then
            Return False
        Else
            Return True
        End If

    End Function


End Class
End Namespace
