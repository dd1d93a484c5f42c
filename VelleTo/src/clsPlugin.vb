Option Explicit On

Imports System.Data
Imports System.Data.DataTable
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Xml
Imports System.IO
Imports System.IO.Path
Imports System.Security.Permissions
Imports System.Security.Principal

Imports VelleTo.clsUtils

Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports CyteDor
Imports CyteDor.Model.Integracoes.MercaFacil

Imports CyteDor.Model.Integracoes.MercaFacil.clsMercaFacil
Imports CyteDor.Model.Integracoes.IFood

<ComClass()>
Partial Public Class clsPlugin

    'flag para verificar que não existe necessidade de realizar nova sincronização, ou para controlar reexecução de sincronização caso falhe
    Private Shared _sincronizado As Boolean
    ''' <summary>
    ''' Serves a point-of-sale app through COM: it looks up NFC-e query and QR-code URLs, checks
    ''' connectivity and admin rights, converts and rounds number strings, reads the local SQLite
    ''' databases, wraps denied NFC-e XML, returns TEF sequence numbers and hands requests to the
    ''' MercaFacil integration. NFC-e URLs live in the shared list _lstUrlsNFce, which every
    ''' instance sees, so RetUrl_NFCe finds a URL only after the list has been filled from the local
    ''' urls_nfce table or the web service. The constructor starts the URL sync only when pdv.exe
    ''' exists in AppPath, and the two shared flags track across instances whether that sync is done
    ''' or failed.
    ''' </summary>
    Private Shared _sincronizaFalhou As Boolean

    'lista urls nfce sincronizadas do manager, no db do pdv
    Private Shared _lstUrlsNFce As List(Of UrlsNfce) = New List(Of UrlsNfce)

    Public Sub New()
        ' Sync runs only on a till (pdv.exe next to the app), so instances created elsewhere leave
        ' the shared URL list untouched.
        If File.Exists(mdlGeral.AppPath & "\pdv.exe") Then
            SincronizarUrls()
        End If
    End Sub

    ''' <summary>
    ''' Atualiza a lista sincronizada de urls de consulta da nf-e
    ''' </summary>
    Private Sub AtualizarListaUrlsNfce()
        Dim dal As New ClsDAL
        Dim q As String = "select estado, ambiente, url_qrcode, url_consulta from urls_nfce"
        Dim dt As DataTable = dal.ExecutaQueryDT(q, "")

        ' An empty urls_nfce table is only logged, leaving the shared list as it was, so later
        ' lookups in RetUrl_NFCe find nothing and return Nothing.
        If dt.Rows.Count > 0 Then
            Dim lst = New List(Of UrlsNfce())
            For Each drow As DataRow In dt.Rows
                ' Rows are appended to the shared list without clearing it first; when rows
                ' repeat, List.Find in RetUrl_NFCe uses the first matching entry.
                _lstUrlsNFce.Add(New UrlsNfce With {
                    .estado = drow("estado"),
                    .ambiente = drow("ambiente"),
                    .url_qrcode = drow("url_qrcode"),
                    .url_consulta = drow("url_consulta")
                    })
            Next
        Else
            mdlGeral.CriarLog("Não foram encontradas urls de consulta e qr code nfce sincronizadas nos dados do pdv", "", "", False, False, False)
        End If
    End Sub

    Private Function BuscarUrlsNfceWS() As List(Of UrlsNfce)
        Dim headers As New Dictionary(Of String, String)
        ' The base address comes from the hostaddress key of the wslinear INI section, so a
        ' missing key yields the relative path "/api/nfce/urls".
        Dim sUrl As String = mdlGeral.LeINI("wslinear", "hostaddress", "", "") & "/api/nfce/urls"

        headers.Add("Method", "GET")
        headers.Add("ContentType", "application/json")
        headers.Add("token", "")

        Dim msgRetorno As String = ""

        Dim objRet = mdlGeral.Enviar_Requisicao(headers, msgRetorno, sUrl, Me)

        ' The raw response text is read as a JSON array of UrlsNfce objects whose property names
        ' must match the JSON keys for Json.NET to fill them.
        Dim retorno = JsonConvert.DeserializeObject(Of List(Of UrlsNfce))(msgRetorno.ToString())
        Return retorno

    End Function

#Region "   FUNÇÕES UTILITÁRIAS"
    Public Function Validar_ConexaoNET(Optional sEndereco As String = "") As Boolean
        Try
            If Trim(sEndereco) = "" Then
                sEndereco = "8.8.8.8"
            End If
            If mdlGeral.IsConnected(sEndereco) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mdlGeral.CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsPlugin", "Validar_ConexaoNET", False, True, False)
            Return False
        End Try
    End Function

    Public Function Validar_ConexaoWeb(Optional sEndereco As String = "") As Boolean
        Try
            If Trim(sEndereco) = "" Then
                sEndereco = "8.8.8.8"
            End If
            ' Same default host as Validar_ConexaoNET, but the check goes through
            ' VerificarConexaoInternet instead of IsConnected, and any exception becomes False.
            Return VerificarConexaoInternet(sEndereco)

        Catch ex As Exception
            mdlGeral.CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "clsPlugin", "Validar_ConexaoNET", False, True, False)
            Return False
        End Try
    End Function

    Public Function IsUsuarioAdministrado() As Boolean
        Try
            Dim winIdentity As WindowsIdentity = WindowsIdentity.GetCurrent
            Dim winPrincipal As New WindowsPrincipal(winIdentity)

            ' True only when the current Windows identity's token holds the built-in
            ' Administrators role; access errors and any other exception give False.
            Return winPrincipal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As UnauthorizedAccessException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function ExecutarSQL_CFe(SQL As String) As Object
        Try
            ' The reader is returned while its connection stays open, so the caller owns the
            ' reader and must close it; any failure, including a bad SQL statement, returns
            ' Nothing.
            Dim db As New SQLiteConnection("Data Source=" & CaminhoSQLite(AppPath & "\cfe.db3") & ";Version=3;" & SenhaSQLite())
            db.Open()
            Dim cmd As New SQLiteCommand(SQL, db)
            Dim reader As SQLiteDataReader = cmd.ExecuteReader()
            Return reader
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Função responsável por ler um determinado arquivo e retornar seus bytes em uma String Base64
    ''' </summary>
    ''' <param name="fileName">Nome + Caminho do Arquivo</param>
    ''' <returns>String em Base64 dos bytes do arquivo</returns>
    ''' <remarks>Utilizar mais para Certificados</remarks>
    Public Shared Function ReadFileByteArray(fileName As String) As String
        Try
            Dim fileStream As System.IO.FileStream = New System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ' The array is sized to the file length, so an empty file gives a zero-length array
            ' and an empty Base64 string; an unreadable path also returns an empty string.
            Dim bytes(fileStream.Length - 1) As Byte
            fileStream.Read(bytes, 0, Convert.ToInt32(fileStream.Length))
            fileStream.Close()
            Return Convert.ToBase64String(bytes)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function RetUrl_NFCe(iTipo As Integer, sUF As String, TPAmbiente As Integer, versao_layoutNFCe As String) As String
        Dim r As String
        Dim uf As String = sUF
        Dim tp_ambi As Integer = TPAmbiente

        Try


            'direciona para web service de acordo com o ambiente     

            ' 1 - produção , 2 - homologación
            Dim url_nfce = _lstUrlsNFce.Find(Function(f) f.estado = uf AndAlso f.ambiente = tp_ambi)

            ' Type 0 selects the query URL; every other value selects the QR-code URL.
            If iTipo = 0 Then
                r = url_nfce.url_consulta
            Else
                r = url_nfce.url_qrcode
            End If

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "RetUrl_NFCe", False, True, False)
        End Try
        Return r

    End Function


    Public Function MsgBox(sTitulo As String, sMensagem As String, Optional sOpcao As String = "", Optional iTipoTela As Integer = 0, Optional bRedimensionar As Boolean = False) As Integer
        Dim frm = New FrmMsg
        If sTitulo = "" Then
            sTitulo = "Mensagem do Sistema"
        End If
        ' Default footer text exists only for screen types 0 and 1; other types with no option
        ' text show an empty option label.
        If sOpcao = "" Then
            If iTipoTela = 0 Then
                sOpcao = "ENTRA = CONTINUAR  /  ESC = CANCELAR"
            ElseIf iTipoTela = 1 Then
                sOpcao = "ENTRA = CONTINUAR"
            End If
        End If

        frm.Text = sTitulo
        frm.lblMensagem.Text = sMensagem
        frm.lblOpcao.Text = sOpcao

        ' Messages longer than 80 characters after trimming are top-left aligned, shorter ones
        ' centred; in resize mode the alignment is left as the form sets it.
        If Len(Trim(frm.lblMensagem.Text)) > 80 And bRedimensionar = False Then
            frm.lblMensagem.TextAlign = ContentAlignment.TopLeft
        Else
            If bRedimensionar = False Then
                frm.lblMensagem.TextAlign = ContentAlignment.MiddleCenter
            End If
        End If

        If bRedimensionar Then
            ' Each dimension grows by 20 percent, for example 400 x 200 becomes 480 x 240.
            frm.Width = (frm.Width + (frm.Width * 20) / 100)
            frm.Height = (frm.Height + (frm.Height * 20) / 100)
        End If

        frm.ShowDialog()
        ' Returns 1 only when the user confirmed with Enter; Esc or closing the dialog gives 0.
        If frm.EscolheuEntra Then
            Return 1
        End If
        Return 0

    End Function


    Public Shared Function gVgPt(sEntrada As String, Optional Invert As Boolean = False) As String
        ' Empty, "0.00" and any non-numeric input all give "0".
        If sEntrada = "" Or sEntrada = "0.00" Then
            Return "0"
        End If
        If Not IsNumeric(sEntrada) Then
            Return "0"
        End If
        If Invert Then
            ' Chr(0) is a placeholder so commas and dots swap without clashing: "1.234,56" becomes
            ' "1,234.56".
            gVgPt = Replace(Replace(Replace(sEntrada, ",", Chr(0)), ".", ","), Chr(0), ".")
        Else
            ' Normal mode drops thousand dots then turns the decimal comma into a dot: "1.234,56"
            ' becomes "1234.56".
            gVgPt = Replace(sEntrada, ".", "")
            gVgPt = Replace(gVgPt, ",", ".")
        End If
    End Function

    Public Function Moeda(Valor As Object, Optional Casas As Integer = 2) As Double
        Try
            ' The value is formatted with Casas decimals and the resulting string is implicitly
            ' converted back to Double under the current culture; any conversion error returns 0.
            Return String.Format(("{0:N" & Casas & "}"), Convert.ToDecimal(Valor))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function FormatABNT(Valor As String) As String
        If Valor = "" Then
            Valor = "0"
        End If

        ' Applies round-half-to-even at two decimals: when the third decimal is 5, the second is
        ' even and no digit after the 5 is nonzero, the value is truncated instead of rounded.
        ' Positions are relative to the comma; without a comma InStr returns 0 and digits are
        ' counted from the string start.
        If Mid(Valor, InStr(Valor, ",") + 3, 1) = "5" Then
            Select Case CLng(Val(Mid(Valor, InStr(Valor, ",") + 2, 1)))
                Case "0", "2", "4", "6", "8"
                    ' Example: "1,245" has 5 third and 4 second with nothing after, so Trunca
                    ' gives 1,24; "1,2451" has a trailing 1, so normal rounding gives 1,25.
                    If CLng(Val(Mid(Valor, InStr(Valor, ",") + 4, 100))) = "0" Then
                        Valor = Format(Trunca(Convert.ToDouble(Valor), 2), "###,##0.00")
                    Else
                        Valor = Format(Convert.ToDouble(Valor), "###,##0.00")
                    End If
                Case Else
                    ' An odd second decimal uses ordinary rounding, so "1,255" becomes 1,26.
                    Valor = Format(Convert.ToDouble(Valor), "###,##0.00")
            End Select
        Else
            Valor = Format(Convert.ToDouble(Valor), "###,##0.00")
        End If

        Return Valor
    End Function

    Public Function Trunca(vgValor As String, vgNumDecimais As Object) As Decimal
        ' Shifts by 10^n, floors with Int and shifts back: 1.249 with 2 decimals gives 124.9, then
        ' 124, then 1.24. Int floors toward negative infinity, so -1.245 gives -1.25. Str and Val
        ' use a dot as the decimal separator whatever the culture.
        Return Int(Val(Str((vgValor * (10 ^ vgNumDecimais))))) / (10 ^ vgNumDecimais)
    End Function
#End Region

#Region "   NFCe"
    Public Function ValidaFuncaoNFCe(iTipo As Integer) As Boolean
        Try
            ' plu.mdb is opened as an SQLite file with the same path and password helpers as
            ' cfe.db3.
            Dim db As New SQLiteConnection("Data Source=" & CaminhoSQLite(AppPath & "\plu.mdb") & ";Version=3;" & SenhaSQLite())
            db.Open()

            Dim sHabFunc As String

            cSql = "select cast(pr_valor as text) as pr_valor from parametro where pr_chave = 'PDV_NFCE_HABFUNCAO'"
            Dim cmd As New SQLiteCommand(cSql, db)
            Dim reader As SQLiteDataReader = cmd.ExecuteReader()
            If reader.FieldCount <> 0 And reader.HasRows Then
                reader.Read()
                sHabFunc = reader("pr_valor").ToString()
            End If
            db = Nothing
            reader = Nothing

            ' A missing parameter row or an empty value disables every NFC-e function.
            If sHabFunc = "" Then
                Return False
            End If

            Return ValidarFuncNFCe(sHabFunc, iTipo)

        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "ValidaFuncaoNFCe", False, True, False)
        End Try

    End Function

    Public Function ValidarFuncNFCe(sLinha As String, TipoValidar As Integer) As Boolean
        Try
            ' The flag string is indexed from 1: for "101", type 2 reads "0" and gives False.
            ' "1"/"0" convert to True/False; a position past the end or below 1 raises an error
            ' that is logged, and the function then returns False.
            Return Mid(sLinha, TipoValidar, 1)
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "ValidaFuncaoNFCe", False, True, False)
        End Try
    End Function

    ''' <summary>
    ''' Retorna o nome da Tabela no PDV
    ''' </summary>
    ''' <param name="sNomeTabela">Nome da Tabela a ser pesquisada</param>
    ''' <param name="sCriterio">Filtro para a Pesquisa</param>
    ''' <param name="sCampoRetorno">Campo de Retorno</param>
    ''' <param name="sTipo">Tipo do Campo a ser retornado</param>
    ''' <param name="sAlias">Alias do campo de retorno, utilizar nas tabelas que possuem dois nomes no sistema</param>
    ''' <returns>Nome ou Codigo na tabela informada</returns>
    Public Function LerNomePDV(sNomeTabela As String, sCriterio As String, sCampoRetorno As String, Optional sTipo As String = "C", Optional NomeMDB As String = "cfe.db3", Optional sAlias As String = "") As Object
        Dim rs As Object
        Dim Nome_Retorno As String = ""
        Dim csql As String

        Dim cCampo As Object
        Dim db As Object
        Try
            ' Late-bound COM connection; the file is opened under the app folder with the password
            ' from settings.
            db = CreateObject("vbRichClient5.cConnection")
            db.OpenDB(mdlGeral.AppPath & "\" & NomeMDB, My.Settings.SenhaBancoPDV, True)
            Nome_Retorno = ""
            ' The table, column and criterion are joined into the SQL text as given, so the
            ' criterion must already be valid SQL with its own quoting.
            csql = "select " & sCampoRetorno & " from " & sNomeTabela
            If sCriterio <> "" Then
                csql = csql & " where " & sCriterio
            End If
            If cCampo <> "" Then
                csql = csql & " order by " & cCampo

            End If
            rs = db.openrecordset(csql)
            ' Only the first row is read; sAlias names the column to read when the result column
            ' is exposed under another name.
            If Not rs.EOF Then
                If sAlias = "" Then
                    Nome_Retorno = rs(sCampoRetorno).Value
                Else
                    Nome_Retorno = rs(sAlias).Value
                End If
            End If
            If String.IsNullOrEmpty(sTipo) Then
                sTipo = ""
            End If
            If Nome_Retorno = "" Or String.IsNullOrEmpty(Nome_Retorno) Then
                ' An empty result becomes "0" for type "N" and "" for "C" and "D"; other types
                ' keep "".
                Select Case sTipo
                    Case "N"
                        Nome_Retorno = "0"
                    Case "C", "D"
                        Nome_Retorno = ""
                End Select
            End If
            rs = Nothing
            db = Nothing
            Return Nome_Retorno
        Catch ex As Exception
            mdlGeral.CriarArquivoLog("Erro LerNomePDV: " & ex.Message & " / " & ex.StackTrace & " / csql = " & csql & " / csqlFiltro = " & sCriterio, "", "", False, False, False)

            ' Errors are logged with the SQL and criterion and return the same per-type defaults
            ' as an empty result.
            Select Case sTipo
                Case "N"
                    Nome_Retorno = "0"
                Case "C"
                    Nome_Retorno = ""
                Case "D"
                    Nome_Retorno = ""
            End Select
            rs = Nothing
            db = Nothing
            Return Nome_Retorno
        End Try
    End Function

    Public Function Base64Encode(ByVal plainText As String) As String
        Return mdlGeral.Base64Encode(plainText)
    End Function

    Public Function Base64Decode(ByVal base64EncodedData As String) As String
        Return mdlGeral.Base64Decode(base64EncodedData)
    End Function

    Public Function ByteArrayToBase64Encode(array() As Byte) As String

    End Function
    ''' <summary>
    ''' Ajusta XML para NFCe Denegada
    ''' </summary>
    ''' <param name="strXml">XML a ser ajustado</param>
    ''' <param name="strNFCeLayout">Layout da NFCe</param>
    ''' <returns>String do XMl Ajustado</returns>
    Public Function GerarXMLDenegado(strXml As String, strNFCeLayout As String) As String

        Dim xmlDoc As New XmlDocument()
        Try
            Dim str As String = strXml
            ' Both namespace declarations and any XML declaration are stripped so the fragments
            ' sit unqualified inside the new root.
            str = Replace(str, "xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            str = Replace(str, "xmlns=""http://www.w3.org/2000/09/xmldsig#""", "")
            str = Replace(str, "<?xml version=""1.0"" encoding=""utf-8""?>", "")
            str = Replace(str, "<?xml version=""1.0""?>", "")

            ' CARREGA O XML.
            xmlDoc.LoadXml("<nfeProc versao=""" & strNFCeLayout & """>" & str & "</nfeProc>")
            ' ATRIBUI O XML AJUSTADO NA VARIAVEL "STR".
            str = xmlDoc.InnerXml

            Return str
        Catch ex As Exception
            CriarArquivoLog("Falha ao gerar XML Denegado: " & ex.Message & " / " & ex.StackTrace, "clsPlugin", "GerarXMLDenegado", False, False, False)
            ' The parse error is logged and rethrown, so callers get the exception, not an empty
            ' string.
            Throw
        End Try

    End Function


    Public Function ProxSeqTEF(Coo As Integer, NSU As String) As Integer
        Try
            Dim db As New SQLiteConnection("Data Source=" & CaminhoSQLite(AppPath & "\cfe.db3") & ";Version=3;" & SenhaSQLite())
            db.Open()
            Dim iSeq As Integer
            ' COO is concatenated as an integer while NSU is bound as a parameter, and a Nothing
            ' NSU is bound as an empty string.
            cSql = "select seq from tef where coo = " & Coo & " and nsu = @nsu"
            Dim cmd As New SQLiteCommand(cSql, db)
            cmd.Parameters.AddWithValue("@nsu", If(NSU, ""))
            Dim reader As SQLiteDataReader = cmd.ExecuteReader()
            If reader.FieldCount <> 0 And reader.HasRows Then
                reader.Read()
                iSeq = reader("seq").ToString()
            End If
            db = Nothing
            reader = Nothing

            ' No stored row, or a stored 0, gives 1; otherwise the stored seq is returned
            ' unchanged, and an error gives 0.
            If iSeq = 0 Then
                Return 1
            Else
                Return iSeq
            End If
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "ProxSeqTEF", False, True, False)
        End Try
    End Function

#End Region

#Region "   MERCA FÁCIL"
    ''' <summary>
    ''' The till's store is that of its MercaFacil integration (plu.db3 in its folder) and its number
    ''' the one it gave in DefinirAppPath.
    ''' </summary>
    Private Function NovoMercaFacil() As CyteDor.Model.Integracoes.MercaFacil.clsMercaFacil
        ' Val turns the "0" that LerNomePDV gives for a missing MERCAFACIL row into 0, and
        ' non-numeric text into its leading number or 0.
        Return New CyteDor.Model.Integracoes.MercaFacil.clsMercaFacil With {
            .Filial = Val(LerNomePDV("integracao", "nome_integracao = 'MERCAFACIL'", "filial", "N", nomeArquivoPLU)),
            .Caixa = Val(CaixaImpressora)}
    End Function

    Public Function MercaFacil_Consultar_Cliente(CpfCnpj As String, ByRef ObjRetorno As Object) As Object
        Try
            Dim oMercaFacil = NovoMercaFacil()

            ' Each call builds a new integration object, so nothing is cached between calls; any
            ' exception gives False.
            Return oMercaFacil.MF_Consultar_Cliente(CpfCnpj, ObjRetorno, AppPath)
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "MercaFacil_Consultar_Cliente", False, True, False)
            Return False
        End Try

    End Function

    Public Function MercaFacil_Consultar_Descontos(CpfCnpj As String, ByRef ObjRetorno As Object, ByRef oCol As Object) As Object
        Try
            Dim i As Integer
            Dim oMercaFacil = NovoMercaFacil()
            If oMercaFacil.MF_Consultar_Descontos(CpfCnpj, ObjRetorno, AppPath) Then
                ' On success each discount is added to the caller's collection under keys "1", "2"
                ' and so on, counting from 1 in the order returned.
                For Each d As CyteDor.Model.Integracoes.MercaFacil.ProductDiscount In ObjRetorno.product_discounts
                    i = i + 1
                    oCol.Add(d, i.ToString())
                Next
                ' Both outcomes are logged with the document number to trace which customer
                ' lookups succeeded.
                CriarLog("Retorno True - Consulta: " & CpfCnpj, "clsPlugin", "MercaFacil_Consultar_Descontos", False, True, False)
                Return True
            Else
                CriarLog("Retorno False - Consulta: " & CpfCnpj, "clsPlugin", "MercaFacil_Consultar_Descontos", False, True, False)
                Return False
            End If
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "MercaFacil_Consultar_Descontos", False, True, False)
            Return False
        End Try
    End Function
    Public Function MercaFacil_Sales_Confirmations(nrv As Integer, data As String, ByRef ObjRetorno As Object, Optional cancelado As Boolean = False) As Object
        Try
            Dim oMercaFacil = NovoMercaFacil()

            ' The cancelled flag is passed with the sale number and date, so the same call
            ' confirms both completed and cancelled sales.
            If oMercaFacil.MF_Sales_Confirmations(nrv, data, cancelado, ObjRetorno, AppPath) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "MercaFacil_Consultar_Descontos", False, True, False)
            Return False
        End Try
    End Function

    Public Function Validacao_MF_Sales_Confirmations(AppPath As String) As Object
        Try
            Dim oMercaFacil = NovoMercaFacil()
            ' The check runs on a separate thread started with the given AppPath, which shadows
            ' the module-level one, and this call returns without waiting for it; only an error
            ' while creating or starting the thread gives False.
            Dim t As New Threading.Thread(AddressOf oMercaFacil.TH_Validacao_MF_Sales_Confirmations)
            t.Start(AppPath)


        Catch ex As Exception
            CriarLog("Erro: " & ex.Message, "clsPlugin", "Validacao_MF_Sales_Confirmations", False, True, False)
            Return False
        End Try
    End Function
#End Region

#Region "   IFOOD"
    Public Function IFood_BuscarPedido(ByRef Dados_Pedido As Object, ByRef PedidoIFood As String, ByRef objPedidoIFood As Object, AppPath As String) As Boolean

    End Function

    Public Sub IFood_Integrar(AppPath As String)

    End Sub

    Public Function IFood_Despachar_Pedido(PedidoIFood As String) As Boolean

    End Function
#End Region

End Class
