' Lets an operator key in, by hand, card and wallet payments that were taken on a standalone POS
' terminal, and tie each one to its sale record. Retornar_LancPOS_CFe lists the payments of one
' day from mpcfe and merges in deferred receipts from Retornar_LancPOS_VP. Preencher_Grid_LancPOS
' shows that list in a grid. Digitar_POS collects the payment data through ColetarDados dialogs
' and writes a TEF row, Cancelar_POS marks a row cancelled and Apagar_POS deletes one. Every query
' method builds its SQL in the shared module-level cSql string. After a write or a cancel, the
' sale's data is rebuilt through the plugin's RecriarTF.
Imports VelleTo.VelleToDALengine
Imports CyteDor.NFCeDAL
Imports CyteDor.SatClass
Imports CyteDor.ClassesPublicas
Imports VelleToClass
Imports VelleTo.RespostaStatus
Imports CyteDor.RespostaCFeEntities.Resposta

Namespace LancPOS
''' <summary>
''' Instance members open the typing form and check for pending entries; the Shared members do all
''' of the query, grid and TEF work and need no instance.
''' </summary>
Public Class clsLancPOS


    ''' <summary>
    ''' Copies the given paths, the printer's cash-register id and the two optional values into
    ''' module-level fields read elsewhere; nothing is validated.
    ''' </summary>
    Public Sub DefinirAppPath(strPath As String, strPathTrans As String, strCX As String, Optional sCSC As String = "", Optional sIdToken As String = "")
        AppPath = strPath
        AppPathTrans = strPathTrans
        CaixaImpressora = strCX
        AppPathCSC = sCSC
        AppPathIdToken = sIdToken
    End Sub

    ''' <summary>
    ''' Shows FrmPagamentosPOS modally and disposes it. The plugin object and the date are handed to
    ''' the form only when the plugin is not Nothing. Returns True whatever happens in the form.
    ''' </summary>
    Function Lancar_Dados_POS(ByRef clsPluginPDV As Object, dataMov As String) As Boolean
        Dim Frm As New FrmPagamentosPOS
        If clsPluginPDV IsNot Nothing Then
            Frm.Informar_ClsPluginPDV(clsPluginPDV, dataMov)
        End If
        Frm.ShowDialog()
        Frm.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Uses filter 0, so True means at least one card payment of the day has no matching TEF row.
    ''' If the query returns Nothing, reading Rows throws and the catch logs it; the function then
    ''' falls through and returns the default False.
    ''' </summary>
    Function Validar_POS_Pendentes(dataMov As String) As Boolean
        Try
            If Retornar_LancPOS_CFe(0, dataMov).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            CriarLog("Erro " & ex.Message & "/" & ex.StackTrace, "clsLancPOS", "Validar_POS_Pendentes", False, False, False)
        End Try
    End Function

    ''' <summary>
    ''' Esta rotina retorna os registros a serem lançados do POS.
    ''' </summary>
    ''' <param name="filtro">0-Todos, 1-Somente não digitados, 2-Somente digitados Aprovados, 3-Somente digitados e cancelados</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Retornar_LancPOS_CFe(filtro As Integer, dataMov As String) As DataTable
        ' Builds a single table with the schema of the mpcfe query and appends the
        ' deferred-receipt rows to it, so the grid and the pending check see both sources as one
        ' list.
        Dim Sql As New ClsDAL
        Dim dt As New DataTable
        Dim dtVP As New DataTable
        Dim dtServer As New DataTable
        Dim retLinha As New ArrayList
        Try
            ' The TEF join requires the same sale number (coo = nrv), the same amount and the same
            ' payment id (seq = id), so each payment of a sale matches only its own TEF row.
            cSql = "select mp.data,mp.num_nfce, mp.nrv, mp.caixa, mp.codmp, mp.vlrmp, mp.tpintegra, mp.codfin, mp.nomefin,mp.id ,tef.nsu as digitado, tef.codigo, tef.autorizatrans, tef.parcelas, tef.status "
            cSql += "From mpcfe mp "
            cSql += "left outer join TEF on coo = mp.nrv and mp.vlrMP = valor and mp.id = tef.seq "
            ' Only payments with codmp 3 or 4, tpintegra 2 and statuscupom 0 are listed.
            cSql += "where (mp.codmp = 3 or mp.codmp = 4) and "
            cSql += "mp.tpintegra = 2 and "
            cSql += "mp.statuscupom = 0 and "
            ' Filter 0 keeps payments with no TEF row for that sale, amount and id. Filter 1 keeps
            ' those with a matching row of status 0. Filter 3 keeps those whose sale has a
            ' status-1 row of the same amount, without the id check. Filter 2, or any other value,
            ' adds no condition.
            Select Case filtro
                Case 0 ' ******* Todos
                    cSql += "nrv not in (select coo from tef where coo = mp.nrv And mp.vlrmp = valor and seq = mp.id) And "
                Case 1 ' ******* Somente não digitados
                    cSql += "nrv in (select coo from tef where coo = mp.nrv And mp.vlrmp = valor and status = 0 and seq = mp.id) And "
                Case 2 ' *******  Somente digitados Aprovados
                Case 3 ' ******* Somente digitados e cancelados
                    cSql += "nrv in (select coo from tef where coo = mp.nrv And mp.vlrmp = valor and status =1) And "
            End Select
            ' Doubling quotes keeps an apostrophe in dataMov from ending the literal. The date is
            ' compared as text, so dataMov must be written exactly as mp.data is stored.
            cSql += "mp.data = '" & Replace(dataMov, "'", "''") & "' "
            cSql += "order by mp.data, mp.hora desc"
            dt = Sql.ExecutaQueryDT(cSql, "cfe.db3")
            dtVP = Retornar_LancPOS_VP(filtro, dataMov)
            ' Clone copies only the columns, so rows are imported one by one. If dt were Nothing,
            ' Clone would throw and the catch would return Nothing.
            dtServer = dt.Clone()
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    dtServer.ImportRow(row)
                Next row
            End If
            ' The mpcfe query has 15 columns and the deferred query has 12, so the usual path is
            ' the name-by-name copy below. There, a deferred row leaves num_nfce, codmp and
            ' tpintegra null.
            If (dtVP Is Nothing OrElse dtVP.Rows.Count <= 0) Then
                Return dtServer
            ElseIf dtVP.Columns.Count = dtServer.Columns.Count Then
                For Each row As DataRow In dtVP.Rows
                    dtServer.ImportRow(row)
                Next row
                Return dtServer
            Else
                For Each row As DataRow In dtVP.Rows
                    Dim newRow As DataRow = dtServer.NewRow()
                    For Each col As DataColumn In dtVP.Columns
                        If dtServer.Columns.Contains(col.ColumnName) Then
                            newRow(col.ColumnName) = row(col.ColumnName)
                        End If
                    Next col

                    dtServer.Rows.Add(newRow)
                Next row
                Return dtServer
            End If
        Catch ex As Exception
            CriarLog("Erro " & ex.Message & "/" & ex.StackTrace, "clsLancPOS", "Retornar_LancPOS_CFe", False, False, False)
            ' Callers receive Nothing on any error, not an empty table.
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Lists the deferred receipts of the day that were paid with a payment method not marked for
    ''' TEF and mapped to codmpsatnfce 3 or 4. The method codes come from fin.mdb, while the
    ''' receipts are read from cfe.db3.
    ''' </summary>
    Public Shared Function Retornar_LancPOS_VP(filtro As Integer, dataMov As String) As DataTable
        Dim Sql As New ClsDAL
        Dim dt As New DataTable
        Dim retLinha As New ArrayList
        Try
            Dim codifs As New List(Of Integer)

            ' t_tef is compared as the text '0', so the column is expected to hold text.
            Dim dtServer As DataTable = Sql.ExecutaQueryDT_MDB("select codigo from finalizadoras where t_tef = '0' and codmpsatnfce in (3,4)", "fin.mdb")

            For Each dr As DataRow In dtServer.Rows
                codifs.Add(Convert.ToInt32(dr("codigo")))
            Next

            ' With no qualifying payment method the IN list would be empty, so the method stops
            ' here. Retornar_LancPOS_CFe treats the resulting Nothing as having no deferred rows.
            If codifs.Count <= 0 Then
                Return Nothing
            End If
            ' 2. Transformar em "29,30,31" para usar no SQL
            Dim idsFormatados As String = String.Join(",", codifs)
            ' Installments of one sale are summed into a single vlrmp by the group by on rp.nrv.
            ' The TEF join here matches only the sale number and seq, not the amount.
            cSql = "select rp.data, rp.nrv, rp.caixa, sum(rp.vlrtitulo)as vlrmp, rp.codfin, rp.nomefin, rp.id, tef.nsu as digitado, tef.codigo, tef.autorizatrans, tef.parcelas, tef.status "
            cSql += "from recebimentos_prazo rp "
            cSql += "left outer join TEF on coo = rp.nrv and rp.id = tef.seq "
            cSql += "where codfin IN (" & idsFormatados & ") And "
            ' Unlike the mpcfe query, these filters check only the TEF sale number and status, not
            ' the amount or the payment id.
            Select Case filtro
                Case 0 ' ******* Todos
                    cSql += "nrv not in (select coo from tef where coo = rp.nrv ) And "
                Case 1 ' ******* Somente não digitados
                    cSql += " nrv in (select coo from tef where coo = rp.nrv and status = 0 ) And "
                Case 2 ' *******  Somente digitados Aprovados
                Case 3 ' ******* Somente digitados e cancelados
                    cSql += "nrv in (select coo from tef where coo = rp.nrv and status =1 ) And "
            End Select
            cSql += "rp.data = '" & Replace(dataMov, "'", "''") & "' "
            cSql += "group by rp.nrv "
            cSql += "order by rp.data desc"
            dt = Sql.ExecutaQueryDT(cSql, "cfe.db3")
            Return dt
        Catch ex As Exception
            CriarLog("Erro " & ex.Message & "/" & ex.StackTrace, "clsLancPOS", "Retornar_LancPOS_CFe", False, False, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Esta rotina preenche o grid com os lançamentos a serem utilizados para digitação
    ''' </summary>
    ''' <param name="grd">Grid a ser preenchido</param>
    ''' <param name="dt">DataTable com dados para preenchimento</param>
    ''' <param name="imgList">Image list com as imagens de Vazio e Y para indicação de Cancelado e preenchido Tef</param>
    ''' <returns></returns>
    Public Shared Function Preencher_Grid_LancPOS(ByRef grd As DataGridView, dt As DataTable, imgList As ImageList) As Boolean
        ' Clears the grid and adds one row per DataRow, finding each cell by column name. The grid
        ' must therefore have columns named nrv, caixa, emissao, valor, finalizadora, nsu, codigo,
        ' autorizacao, status, id, parcelas, tf and cancelado. A missing column throws; the rows
        ' added so far stay, and the method returns False.
        Try
            grd.Rows.Clear()
            For Each row As DataRow In dt.Rows
                Dim r As New DataGridViewRow
                r.CreateCells(grd)
                ' Zero-padded display, for example sale 123 shows as 000123 and register 5 as 005.
                r.Cells(grd.Columns("nrv").Index).Value = Format(row("nrv"), "000000")
                r.Cells(grd.Columns("caixa").Index).Value = Format(row("caixa"), "000")
                r.Cells(grd.Columns("emissao").Index).Value = Format(row("data"), "dd/MM/yyyy")
                ' Two decimals with a thousands separator; the separator characters follow the
                ' current culture.
                r.Cells(grd.Columns("valor").Index).Value = Format(row("vlrmp"), "#,##0.00")
                r.Cells(grd.Columns("finalizadora").Index).Value = row("nomefin")

                ' Rows with no TEF match carry nulls in the TEF columns, so each one is replaced
                ' by a default before display.
                r.Cells(grd.Columns("nsu").Index).Value = (fgVerificaNulo(row("digitado"), "")).ToString
                r.Cells(grd.Columns("codigo").Index).Value = (fgVerificaNulo(row("codigo"), 0)).ToString
                r.Cells(grd.Columns("autorizacao").Index).Value = fgVerificaNulo(row("autorizatrans"), "")
                r.Cells(grd.Columns("status").Index).Value = fgVerificaNulo(row("status"), "0")
                r.Cells(grd.Columns("id").Index).Value = fgVerificaNulo(row("id"), "0")
                ' A missing or zero installment count is shown as 1. The custom format "1" has no
                ' digit placeholder, so formatting 0 with it yields the literal 1. A count of 3 is
                ' shown as 3.
                If Convert.ToInt32(fgVerificaNulo(row("parcelas"), 0).ToString) = 0 Then
                    r.Cells(grd.Columns("parcelas").Index).Value = Format(Convert.ToInt32(fgVerificaNulo(row("parcelas"), 0).ToString), "1")
                Else
                    r.Cells(grd.Columns("parcelas").Index).Value = Convert.ToInt32(fgVerificaNulo(row("parcelas"), 0).ToString)
                End If
                ' An NSU counts as typed only if something is left after trimming zeros. For
                ' example, 0000000000 counts as not typed and gets image 1, while 0000000123 gets
                ' image 0.
                If fgVerificaNulo(row("digitado"), "").ToString.Trim("0"c) <> "" Then
                    r.Cells(grd.Columns("tf").Index).Value = imgList.Images(0)
                Else
                    r.Cells(grd.Columns("tf").Index).Value = imgList.Images(1)
                End If
                ' Any non-zero status, such as the 1 set by Cancelar_POS, shows image 0 in the
                ' cancelled column.
                If fgVerificaNulo(row("status"), 0) <> 0 Then
                    r.Cells(grd.Columns("cancelado").Index).Value = imgList.Images(0)
                Else
                    r.Cells(grd.Columns("cancelado").Index).Value = imgList.Images(1)
                End If
                grd.Rows.Add(r)
            Next
            Return True
        Catch ex As Exception
            CriarLog("Erro " & ex.Message & "/" & ex.StackTrace, "clsLancPOS", "Preencher_Grid_LancPOS", False, False, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Esta rotina apaga o registro POS diretamente na TEF para ser redigitado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Apagar_POS(ID_Codigo As Long) As Boolean
        ' Deletes the TEF row only when the confirmation dialog returns 1. It returns True whether
        ' the user confirmed or declined, and False only when an exception is raised.
        Dim Sql As New ClsDAL
        Dim Pl As New clsPlugin
        Try
            ' ID_Codigo is a Long, so the concatenated text is always a plain number.
            cSql = "Delete from TEF where codigo = " & ID_Codigo
            If Pl.MsgBox("Apgar Registro Digitado POS", "Deseja apagar o registro Selecionado?", "Entra = Confirmar   Sair = Cancelar", frmMsgBox.Command.YesNo, False) = 1 Then
                Sql.ExecuteSQL(cSql, "", 0)
                Pl.MsgBox("Apagar Registro Digitado POS", "O registro foi apagdo com sucesso.", "Entra = Confirmar", 0, False)
            End If
            Return True
        Catch ex As Exception
            CriarLog("Erro " & ex.Message & "/" & ex.StackTrace, "clsLancPOS", "Apagar_POS", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esta rotina cancela o lançamento de POS.
    ''' </summary>
    ''' <param name="ID_Codigo">Codigo que identifica o registro a ser cancelado.</param>
    ''' <param name="NRV"></param>
    ''' <param name="Caixa"></param>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Cancelar_POS(ID_Codigo As Long, NRV As Long, Caixa As Integer, Data As Date, Optional clsPluginPDV As Object = Nothing) As Boolean
        ' Marks the TEF row with status 1 without asking, which is the status that filter 3 and
        ' the cancelled image look for. Then it asks the plugin, through a late-bound call, to
        ' rebuild the sale, using the same date as start and end and the sale number.
        Dim Sql As New ClsDAL
        Dim Pl As New clsPlugin
        Try
            cSql = "update TEF set status = 1 where codigo = " & ID_Codigo
            Sql.ExecuteSQL(cSql, "", 0)
            Pl.MsgBox("Cancelar Registro Digitado POS", "O registro foi cancelado com sucesso.", "Entra = Confirmar", 0, False)
            If clsPluginPDV IsNot Nothing Then
                clsPluginPDV.RecriarTF(False, Data.ToString("yyyy-MM-dd"), Data.ToString("yyyy-MM-dd"), NRV.ToString, , , , Pl)
            End If
            Return True
        Catch ex As Exception
            CriarLog("Erro " & ex.Message & "/" & ex.StackTrace, "clsLancPOS", "Cancelar_POS", False, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esta rotina faz a digitação do lançamento do POS
    ''' </summary>
    ''' <param name="NRV"></param>
    ''' <param name="Caixa"></param>
    ''' <param name="Data"></param>
    ''' <param name="VlrCupom"></param>
    ''' <param name="VlrPgto"></param>
    ''' <param name="clsPluginPDV"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Digitar_POS(NRV As Long, Caixa As Integer, Data As Date, VlrCupom As Decimal, VlrPgto As Decimal, Optional clsPluginPDV As Object = Nothing, Optional id As Int64 = 0, Optional TipoLancamento As Integer = 1, Optional iStatus As Integer = 0, Optional id_mp As Integer = 0) As Boolean
        ' Collects the NSU and the transaction hour. For TipoLancamento 2 it then collects a
        ' wallet and an authorization code; otherwise it collects an authorization code, an
        ' acquirer and a card brand. Last come the installments. Then it inserts or replaces a TEF
        ' row and asks the plugin to rebuild the sale. Cancelling or leaving empty any required
        ' prompt returns False before anything is written.
        Dim Adquirente, carteira As Object
        Dim Bandeira As Object
        Dim CodigoAutorizacao As String
        Dim BinEstabelecimento As String, iParcelamento As Integer, NsuSitef As String, IDOprNFCoupon As Integer
        Dim Pl As New clsPlugin
        Dim bUsaDedicada As Boolean = False
        Dim Sql As New ClsDAL, cHoraTransacao As String
        Dim IDOprAtual As Integer, qtdParcPOS As String
        Try
            ' BinEstabelecimento is a String, so this stores "0", which is what goes into the bin
            ' and sessao columns.
            BinEstabelecimento = 0
            IDOprNFCoupon = 0
            If Not bUsaDedicada Then
                Dim r As New VelleTo.RespostaStatus.Integrador
                'Aqui pegar NSU da transação
                NsuSitef = ColetarDados(clsSatFiscal.TipoDados.NSU, False, False, False)
                ' An NSU that is all zeros is treated as no entry; for example, 0000000000 aborts
                ' here.
                If NsuSitef.Trim("0"c) = "" Then Return False
                ' Aqui pegar a Hora da Transação
                cHoraTransacao = ColetarDados(clsSatFiscal.TipoDados.HoraTransacao, True, True)
                If TipoLancamento = 2 Then
                    ' aqui pegar Carteira
                    carteira = ColetarDados(clsSatFiscal.TipoDados.Carteira_Tesouraria)
                    If carteira Is Nothing Then Return False
                    ' aqui pegar a Autorizadora
                    CodigoAutorizacao = ColetarDados(clsSatFiscal.TipoDados.CodigoAutorizacao, False, False, False)
                    If CodigoAutorizacao = "" Then Return False
                    r.Resposta.InstituicaoFinanceira = ""
                    r.Resposta.Tipo = 0
                Else
                    ' aqui pegar a Autorizadora
                    CodigoAutorizacao = ColetarDados(clsSatFiscal.TipoDados.CodigoAutorizacao, False, False, False)
                    If CodigoAutorizacao = "" Then Return False
                    ' Aqui pegar o Adquirente
                    Adquirente = ColetarDados(clsSatFiscal.TipoDados.Adquirente)
                    If Adquirente Is Nothing Then Return False
                    ' aqui pegar a Bandeira
                    Bandeira = ColetarDados(clsSatFiscal.TipoDados.Bandeira)
                    If Bandeira Is Nothing Then Return False
                    r.Resposta.InstituicaoFinanceira = Adquirente.DescricaoAuto
                    r.Resposta.Tipo = Bandeira.Tipo
                End If
                r.Resposta.CodigoAutorizacao = CodigoAutorizacao
                r.Resposta.CodigoPagamento = NsuSitef
                ' This late-bound call runs whenever this branch is reached. If clsPluginPDV is
                ' Nothing it throws, and the method returns False through the catch before any TEF
                ' write. IDOprAtual, starting at 0, is what ends up in id_opr.
                clsPluginPDV.StatusOPR_CFe(IDOprAtual)
                Dim id_meioPgto As Integer

                id_meioPgto = id_mp

                Dim qtdParcCarteira As String = ""
                If carteira IsNot Nothing Then
                    ' The wallet's parcelas_TEF value suggests a default installment count for the
                    ' prompt.
                    qtdParcCarteira = (Pl.LerNomePDV("carteiras_tesouraria", "Cod_Carteira =" & Val(carteira.id), "parcelas_TEF", "C", nomeArquivoPLU, ""))
                End If


                ' A wallet value of 3 pre-fills 3. An empty value or 0, or the non-wallet path,
                ' pre-fills 1.
                qtdParcPOS = If(Val(qtdParcCarteira) > 0, qtdParcCarteira, "1")

                Dim qtdParc As Object = ColetarDados(clsSatFiscal.TipoDados.Parcelamento, , , ,(qtdParcPOS))
                ' Pegar Parcelamento
                If qtdParc Is Nothing OrElse qtdParc.ToString = "" Then Return False
                iParcelamento = Val(qtdParc.ToString)
                ' Val of non-numeric text gives 0, which is raised to 1 here.
                If iParcelamento <= 0 Then iParcelamento = 1
                ' ***** Grava TEF
                Dim sNsuSql As String = Replace(NsuSitef, "'", "''")
                Dim sAutorizacaoSql As String = Replace(CodigoAutorizacao, "'", "''")
                ' With an id, REPLACE writes the row under that codigo, replacing an existing TEF
                ' row with the same key. Without one, INSERT leaves codigo to the table. In every
                ' branch, seq receives id_meioPgto, the payment id that the listing queries match
                ' against mp.id or rp.id.
                If id > 0 Then
                    If TipoLancamento = 2 Then
                        cSql = "Replace into TEF(codigo, hora,coo,nsu,nsusitef,valor,tipotransacao,modalidade,modalidadedesc,datahoratr,autorizadora,bandeira,nome_bandeira,nsusitef,bin,parcelas, "
                        cSql &= "nomeinstituicao,status,numcartao, nfatura,autorizatrans,ncodestab,valortef,datatrcanc,ncodredeaut,cpfcliente,id_opr,idrz,data,caixa,vlrdoacao, "
                        cSql &= "instituicaodoacao, pendente,SerialPinPad, idFilaMFe,TipoIDFIla,sessao,Cod_Carteira,seq) Values (" & id & ",'"
                        ' hora is the moment of typing in 24-hour HHmmss. datahoratr comes from
                        ' Data formatted with HH, the 24-hour hour, so 14:05 is written as 14 and
                        ' 05. The typed transaction hour is only passed on to RecriarTF.
                        cSql &= Date.Now.ToString("HHmmss") & "'," & NRV & ",'" & sNsuSql & "','" & sNsuSql & "'," & gVgPt(VlrCupom, False) & ",2002,'0','POS_DIGITADO','" & Data.ToString("yyyyMMddHHmmss") & "','0',0,'"
                        ' In the wallet branches, bandeira is 0, nome_bandeira, nomeinstituicao
                        ' and ncodestab are empty, status comes from iStatus, and Cod_Carteira is
                        ' the wallet id. Valor holds VlrCupom and valortef holds VlrPgto.
                        cSql &= "','" & BinEstabelecimento & "','0','" & iParcelamento & "','','" & iStatus & "','0','0','" & sAutorizacaoSql & "',''," & gVgPt(VlrPgto, False) & ",'0','0','0','" & IDOprAtual & "','0','" & Data.ToString("yyyy-MM-dd") & "',"
                        cSql &= Caixa & ",'0','',0,''," & BinEstabelecimento & "," & IDOprNFCoupon & ",'0'," & Val(carteira.id) & "," & id_meioPgto & ")"
                    Else
                        cSql = "Replace into TEF(codigo, hora,coo,nsu,nsusitef,valor,tipotransacao,modalidade,modalidadedesc,datahoratr,autorizadora,bandeira,nome_bandeira,nsusitef,bin,parcelas, "
                        cSql &= "nomeinstituicao,status,numcartao, nfatura,autorizatrans,ncodestab,valortef,datatrcanc,ncodredeaut,cpfcliente,id_opr,idrz,data,caixa,vlrdoacao, "
                        cSql &= "instituicaodoacao, pendente,SerialPinPad, idFilaMFe,TipoIDFIla,sessao,seq) Values (" & id & ",'"
                        ' In the card branches, bandeira is the numeric brand type, the
                        ' institution and establishment come from the acquirer, and status is
                        ' always '0'.
                        cSql &= Date.Now.ToString("HHmmss") & "'," & NRV & ",'" & sNsuSql & "','" & sNsuSql & "'," & gVgPt(VlrCupom, False) & ",2002,'0','POS_DIGITADO','" & Data.ToString("yyyyMMddHHmmss") & "','0'," & Val(Bandeira.tipo) & ",'" & Bandeira.nome
                        cSql &= "','" & BinEstabelecimento & "','0','" & iParcelamento & "','" & Adquirente.DescricaoAuto & "','0','0','0','" & sAutorizacaoSql & "','" & Adquirente.Estabelecimento & "'," & gVgPt(VlrPgto, False) & ",'0','0','0','" & IDOprAtual & "','0','" & Data.ToString("yyyy-MM-dd") & "',"
                        cSql &= Caixa & ",'0','',0,''," & BinEstabelecimento & "," & IDOprNFCoupon & ",'0'," & id_meioPgto & ")"
                    End If
                Else
                    If TipoLancamento = 2 Then
                        cSql = "Insert into TEF(hora,coo,nsu,nsusitef,valor,tipotransacao,modalidade,modalidadedesc,datahoratr,autorizadora,bandeira,nome_bandeira,nsusitef,bin,parcelas, "
                        cSql &= "nomeinstituicao,status,numcartao, nfatura,autorizatrans,ncodestab,valortef,datatrcanc,ncodredeaut,cpfcliente,id_opr,idrz,data,caixa,vlrdoacao, "
                        cSql &= "instituicaodoacao, pendente,SerialPinPad, idFilaMFe,TipoIDFIla,sessao, Cod_Carteira,seq) Values ('"
                        cSql &= Date.Now.ToString("HHmmss") & "'," & NRV & ",'" & sNsuSql & "','" & sNsuSql & "'," & gVgPt(VlrCupom, False) & ",2002,'0','POS_DIGITADO','" & Data.ToString("yyyyMMddHHmmss") & "','0',0,'"
                        cSql &= "','" & BinEstabelecimento & "','0','" & iParcelamento & "','','" & iStatus & "','0','0','" & sAutorizacaoSql & "',''," & gVgPt(VlrPgto, False) & ",'0','0','0','" & IDOprAtual & "','0','" & Data.ToString("yyyy-MM-dd") & "',"
                        cSql &= Caixa & ",'0','',0,''," & BinEstabelecimento & "," & IDOprNFCoupon & ",'0'," & Val(carteira.id) & "," & id_meioPgto & ")"
                    Else
                        cSql = "Insert into TEF(hora,coo,nsu,nsusitef,valor,tipotransacao,modalidade,modalidadedesc,datahoratr,autorizadora,bandeira,nome_bandeira,nsusitef,bin,parcelas, "
                        cSql &= "nomeinstituicao,status,numcartao, nfatura,autorizatrans,ncodestab,valortef,datatrcanc,ncodredeaut,cpfcliente,id_opr,idrz,data,caixa,vlrdoacao, "
                        cSql &= "instituicaodoacao, pendente,SerialPinPad, idFilaMFe,TipoIDFIla,sessao,seq) Values ('"
                        cSql &= Date.Now.ToString("HHmmss") & "'," & NRV & ",'" & sNsuSql & "','" & sNsuSql & "'," & gVgPt(VlrCupom, False) & ",2002,'0','POS_DIGITADO','" & Data.ToString("yyyyMMddHHmmss") & "','0'," & Val(Bandeira.tipo) & ",'" & Bandeira.nome
                        cSql &= "','" & BinEstabelecimento & "','0','" & iParcelamento & "','" & Adquirente.DescricaoAuto & "','0','0','0','" & sAutorizacaoSql & "','" & Adquirente.Estabelecimento & "'," & gVgPt(VlrPgto, False) & ",'0','0','0','" & IDOprAtual & "','0','" & Data.ToString("yyyy-MM-dd") & "',"
                        cSql &= Caixa & ",'0','',0,''," & BinEstabelecimento & "," & IDOprNFCoupon & ",'0'," & id_meioPgto & ")"
                    End If
                End If
                Sql.ExecuteSQL(cSql, "", 0)

                If clsPluginPDV IsNot Nothing Then
                    ' Only this call receives the typed transaction hour; Cancelar_POS omits it.
                    clsPluginPDV.RecriarTF(False, Data.ToString("yyyy-MM-dd"), Data.ToString("yyyy-MM-dd"), NRV.ToString, , , , Pl, , , , , cHoraTransacao)
                End If
            End If
            Return True
        Catch ex As Exception
            CriarLog("Erro: " & ex.StackTrace & " / " & ex.Message, "clsLancPOS", "Digitar_POS", False, False, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Shows either a Coletar text prompt or a POS selection form, depending on TipoDado. It
    ''' returns the typed text or the selected object. A TipoDado with no case returns Nothing.
    ''' </summary>
    Shared Function ColetarDados(TipoDado As clsSatFiscal.TipoDados, Optional AceitarVazio As Boolean = False, Optional AceitarZero As Boolean = False, Optional AceitarSomenteNumeros As Boolean = True, Optional valorPreenchido As String = "") As Object
        Dim C As Coletar
        Dim RetObj As Object = Nothing
        Select Case TipoDado
            Case clsSatFiscal.TipoDados.NSU
                ' Aqui pegar NSU da transação
                C = New Coletar
                C.AceitarVazio = AceitarVazio
                C.AceitarZero = AceitarZero
                C.AceitarSoNumeros = AceitarSomenteNumeros
                C.txtInput.MaxLength = 15
                C.TextoDescritivo = "Digite o NSU"
                C.ShowDialog()
                If AceitarSomenteNumeros Then
                    ' With numbers only, the input goes through CDbl and is padded to ten digits,
                    ' so 123 becomes 0000000123. Empty input makes CDbl throw here, and the
                    ' exception reaches the caller's catch.
                    RetObj = Format(CDbl(C.RetornoDigitado), "0000000000")
                Else
                    ' Text input is left-padded with zeros and cut to 15 characters; for example,
                    ' ABC12 becomes 0000000000ABC12. A full 15-character entry is kept as typed.
                    RetObj = Right("0000000000" & C.RetornoDigitado, 15)
                End If
                C.Dispose()
                C = Nothing
            Case clsSatFiscal.TipoDados.CodigoAutorizacao
                C = New Coletar
                C.AceitarVazio = AceitarVazio
                C.AceitarZero = AceitarZero
                C.AceitarSoNumeros = AceitarSomenteNumeros
                C.txtInput.MaxLength = 14
                C.TextoDescritivo = "Código de Autorização"
                C.ShowDialog()
                ' The authorization code is returned exactly as typed; Digitar_POS treats an empty
                ' string as a cancel.
                RetObj = C.RetornoDigitado
                C.Dispose()
                C = Nothing
            Case clsSatFiscal.TipoDados.Adquirente
                ' ***** Selecionar Adquirente
                Dim F As New POS
                F.Label1.Text = "Selecione a Adquirente"
                F.Tipo = clsSatFiscal.TipoDados.Adquirente
                F.ShowDialog()
                ' Whatever the form leaves in dadosPOS is returned as is; Digitar_POS reads
                ' DescricaoAuto and Estabelecimento from it and treats Nothing as a cancel.
                RetObj = F.dadosPOS
                F.Dispose()
            Case clsSatFiscal.TipoDados.Bandeira
                Dim F As New POS
                F.Label1.Text = "Selecione a Bandeira"
                F.Tipo = clsSatFiscal.TipoDados.Bandeira
                ' The selected brand object supplies tipo and nome for the TEF row, and Tipo for
                ' the response.
                F.ShowDialog()
                RetObj = F.dadosPOS
                F.Dispose()

            Case clsSatFiscal.TipoDados.Pedido_Site_Mercado_IFood
                C = New Coletar
                C.AceitarVazio = AceitarVazio
                C.AceitarZero = AceitarZero
                C.AceitarSoNumeros = AceitarSomenteNumeros
                ' Order numbers accept up to 20 characters, under the flags the caller passes.
                C.txtInput.MaxLength = 20
                C.TextoDescritivo = "Digite o Número do Pedido"
                C.ShowDialog()
                RetObj = C.RetornoDigitado
                C.Dispose()
            Case clsSatFiscal.TipoDados.Carteira_Tesouraria
                ' ***** Selecionar Carteira Tesouraria
                Dim F As New POS
                F.Label1.Text = "Selecione a Carteira Tesouraria"
                F.Tipo = clsSatFiscal.TipoDados.Carteira_Tesouraria
                F.ShowDialog()
                ' The selected wallet must expose id, which is used both for the parcelas_TEF
                ' lookup and for Cod_Carteira.
                RetObj = F.dadosPOS
                F.Dispose()
            Case clsSatFiscal.TipoDados.HoraTransacao
                C = New Coletar
                C.AceitarVazio = AceitarVazio
                C.AceitarZero = AceitarZero
                C.AceitarSoNumeros = AceitarSomenteNumeros
                C.txtInput.MaxLength = 4
                C.TextoDescritivo = "Digite a Hora da Transação (hhmm)"
                C.ShowDialog()
                ' A typed 930 is returned as 0930. An empty entry returns an empty string rather
                ' than throwing, which is why AceitarVazio can be True for the hour.
                If C.RetornoDigitado <> "" Then
                    RetObj = Format(CDbl(C.RetornoDigitado), "0000")
                Else
                    RetObj = ""
                End If
                C.Dispose()
                C = Nothing
            Case clsSatFiscal.TipoDados.Parcelamento
                C = New Coletar
                ' The installment prompt ignores the caller's flags: it must be non-empty,
                ' non-zero and numeric, and its two-character limit caps the count at 99.
                C.AceitarVazio = False
                C.AceitarZero = False
                C.AceitarSoNumeros = True
                C.txtInput.MaxLength = 2
                C.TextoDescritivo = "Quantidade de Parcelas"
                ' valorPreenchido pre-fills the prompt, so the wallet default from Digitar_POS
                ' appears ready to confirm.
                C.ValorInicial = valorPreenchido
                C.ShowDialog()
                RetObj = C.RetornoDigitado
                C.Dispose()
                C = Nothing

        End Select

        ' RetObj stays Nothing for any TipoDado not handled above.
        Return RetObj
    End Function
End Class
End Namespace
