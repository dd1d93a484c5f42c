' Shows a customer's open titles in a checkbox grid and lets the operator choose which ones to pay
' and how much, then hands the decision back through public fields. Load reads key bindings from
' two INI files, fills the grid from objTitulos and totals everything; toggling a checkbox (by
' key, click, double-click or header click) reruns Calcula_Total, which re-sums the checked rows
' and resets the payment box to the net total. Confirming with Enter flags the chosen objTitulos
' items as marcado and sets vlrPagamento and bConfirmou before closing. Calcular_Juros and
' fl_ValorMulta are standalone interest and fine calculators driven by the public parameter
' fields.
Imports System.IO
Imports System.Math

Public Class FrmTitulosCliente
    ''' <summary>
    ''' Key codes are kept as numeric strings read from INI files (e.g. "038") and compared directly
    ''' against e.KeyCode, which converts the text to its number.
    ''' </summary>
    Private TeclaEnter As String, TeclaSair As String, TeclaCima As String, TeclaBaixo As String, teclavalida As Boolean, TeclaLimpa As String, TeclaPonto As String
    Private TeclaSelTitulo As String, TeclaSelTodos As String
    Private clsPlugin As New clsPlugin
    ''' <summary>
    ''' Stays False unless the operator confirms the payment dialog; Escape closes the form with it
    ''' still False.
    ''' </summary>
    Public bConfirmou As Boolean
    Private clsTitulos As New clsTitulosCliente
    ''' <summary>
    ''' Remembers the last bulk check state so the select-all key and the header click alternate
    ''' between checking and unchecking every row; starts True because every loaded row begins
    ''' checked.
    ''' </summary>
    Private bSelecionado As Boolean
    Public vlrPagamento As Double
    ''' <summary>
    ''' Late-bound collection of titles that must be assigned before the form loads, since Load
    ''' builds the grid from it; on confirmation its matching items get marcado = 1.
    ''' </summary>
    Public objTitulos
    ''' <summary>
    ''' Reentry guard: while True, Calcula_Total exits at once and cell clicks are ignored, so bulk
    ''' updates don't recalculate once per row.
    ''' </summary>
    Private bCalculando As Boolean
    Private lTitulo As Long
    Private cValorTotal As Decimal
    Private cMulta As Decimal
    Private cDescontoMaximo As Decimal
    Private cDescontoMaximoBaixa As Decimal
    Private lNumTit As Long
    Private bRecMulta As Boolean
    Private iFinMulta As Integer
    Private bManual As Boolean
    Private nIndex As Long
    Private cTaxa As Decimal
    Private tecla_invalida As Boolean
    ''' <summary>
    ''' Interest and fine parameters copied from the first title in ProcessarTitulos_Grid;
    ''' Calcular_Juros reads iTipoJuros and lCarencia (grace days).
    ''' </summary>
    Public bJuros As Boolean
    Public bMulta As Boolean
    Public iTipoJuros As Integer
    Public iTipoMulta As Integer
    Public cValorJuros As Decimal
    Public cValorMulta As Decimal
    Public lCarencia As Long

    Private Sub txtVlrPgto_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtVlrPgto.KeyDown
        teclavalida = False
        ' The configured decimal key appends a comma at the end and moves the caret there;
        ' SuppressKeyPress stops the raw character from also reaching KeyPress.
        If e.KeyCode = TeclaPonto Then
            txtVlrPgto.Text += ","
            txtVlrPgto.SelectionStart = Len(txtVlrPgto.Text)
            txtVlrPgto.ScrollToCaret()
            e.SuppressKeyPress = True
            teclavalida = True
            Return
        End If

        ' 188 is the comma key code on a standard keyboard; flagging it lets KeyPress accept the
        ' comma even when TeclaPonto is mapped to another key.
        If e.KeyCode = 188 Then 'Teclado normal
            teclavalida = True
        End If

    End Sub

    Private Sub FrmTitulosCliente_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim FILE_NAME As String, FILE_NAME2 As String, strDiretorio As String

        vlrPagamento = 0
        bSelecionado = True

        'Teclas deste formulário
        strDiretorio = Replace(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase), "file:\", "")
        FILE_NAME = strDiretorio & "\teclado.txt"

        FILE_NAME2 = strDiretorio & "\quadatro.ini"
        ' General keys come from teclado.txt, while the two selection keys below come from this
        ' screen's own file; the third argument is the default used when the entry is missing.
        TeclaEnter = mdlGeral.LeINI("Teclas", "Entra", "0", FILE_NAME)
        TeclaSair = mdlGeral.LeINI("Teclas", "sair", "0", FILE_NAME)
        TeclaCima = mdlGeral.LeINI("TECLAS", "Setaparacima", "038", FILE_NAME)
        TeclaBaixo = mdlGeral.LeINI("TECLAS", "Setaparabaixo", "040", FILE_NAME)
        TeclaLimpa = mdlGeral.LeINI("TECLAS", "Limpar", "076", FILE_NAME)
        TeclaPonto = mdlGeral.LeINI("TECLAS", "Ponto", "188", FILE_NAME)
        'Teclas da tela 
        TeclaSelTitulo = mdlGeral.LeINI("TECLAS", "TeclaSelTitulo", "032", FILE_NAME2)
        TeclaSelTodos = mdlGeral.LeINI("TECLAS", "TeclaSelTodos", "119", FILE_NAME2)

        ' Filling the grid also sets all totals and copies the net total into the payment box, so
        ' the form opens proposing full payment.
        ProcessarTitulos_Grid()
        mdlGeral.CriarArquivoLog("Títulos carregados no grid...", "", "", False, False, False)
        grdTitulos.Focus()
        If grdTitulos.Rows.Count > 0 Then
            grdTitulos.Rows(0).Selected = True
        End If
        If txtVlrPgto.Visible = True Then
            ' Selecting the whole text means the first digit typed replaces the proposed value
            ' instead of being appended.
            txtVlrPgto.Select() : txtVlrPgto.Focus() : txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
        End If
        bConfirmou = False
    End Sub

    Private Sub txtVlrPgto_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtVlrPgto.KeyPress
        ' Unless KeyDown just accepted a comma key, only digits and control keys (such as
        ' Backspace) get through; every other character is discarded.
        If teclavalida = False Then
            If Not Char.IsDigit(e.KeyChar) And Not Char.IsControl(e.KeyChar) Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub FrmTitulosCliente_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.KeyCode = TeclaCima Then
                ' Moves the grid selection one row up and scrolls it into view; on the first row
                ' nothing moves, and in every case focus returns to the payment box with its text
                ' selected.
                If grdTitulos.Rows.Count > 0 And grdTitulos.SelectedRows(0).Index <> 0 Then
                    grdTitulos.Focus()
                    grdTitulos.FirstDisplayedScrollingRowIndex = grdTitulos.SelectedRows(0).Index - 1
                    grdTitulos.Rows(grdTitulos.SelectedRows(0).Index - 1).Selected = True
                    e.Handled = True
                End If
                txtVlrPgto.Select() : txtVlrPgto.Focus() : txtVlrPgto.SelectionStart = 0 : txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
            ElseIf e.KeyCode = TeclaBaixo Then
                ' Scrolling so the current row becomes the first visible one keeps the newly
                ' selected next row on screen as the selection walks down.
                If grdTitulos.Rows.Count > 0 And grdTitulos.SelectedRows(0).Index <> grdTitulos.Rows.Count - 1 Then
                    grdTitulos.Focus()
                    grdTitulos.FirstDisplayedScrollingRowIndex = grdTitulos.SelectedRows(0).Index
                    grdTitulos.Rows(grdTitulos.SelectedRows(0).Index + 1).Selected = True
                    e.Handled = True
                End If
                txtVlrPgto.Select() : txtVlrPgto.Focus() : txtVlrPgto.SelectionStart = 0 : txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
            ElseIf e.KeyCode = Keys.Enter Or e.KeyCode = TeclaEnter Then
                ' An empty or zero value while focus is elsewhere just brings the operator to the
                ' payment box without a warning; the checks below only warn once the box already
                ' has focus.
                If (Not IsNumeric(txtVlrPgto.Text) OrElse CDbl(txtVlrPgto.Text) = 0) And txtVlrPgto.Focused = False Then
                    txtVlrPgto.Focus()
                    txtVlrPgto.Select()
                    txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                    Exit Sub
                ElseIf Not (IsNumeric(txtVlrPgto.Text)) Then
                    clsPlugin.MsgBox("Pagamento Titulos", "Atenção! O Valor do Pagamento é inválido. Verifique!", "", 1, False)
                    txtVlrPgto.Select()
                    txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                    Exit Sub
                ElseIf CDbl(txtVlrPgto.Text) = 0 Then
                    clsPlugin.MsgBox("Pagamento Titulos", "Atenção! O Valor do Pagamento é inválido. Verifique!", "", 1, False)
                    txtVlrPgto.Select()
                    txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                    Exit Sub
                ElseIf CDbl(txtVlrPgto.Text) > CDbl(txtTotalLiq.Text) Then
                    clsPlugin.MsgBox("Pagamento Titulos", "Atenção! O Valor do Pagamento não pode ser Maior que o Valor Líquido. Verifique!", "", 1, False)
                    txtVlrPgto.Select()
                    txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                    Exit Sub
                End If
                txtVlrPgto.Text = Format(CDec(txtVlrPgto.Text), "###,##0.00")
                Dim strMsg As String

                ' A positive remainder means partial payment, and the dialog announces that a new
                ' title will be created for it, e.g. net 150,00 paid with 100,00 leaves 50,00.
                If CDbl(txtRestante.Text) > 0 Then
                    strMsg = "Vlr.Líquido: R$ " & Format(CDec(txtTotalLiq.Text), "###,##0.00") & _
                          "   Vlr.Pgto: R$ " & Format(CDec(txtVlrPgto.Text), "###,##0.00") & vbNewLine & _
                          "Vlr. Em Aberto: R$ " & Format(CDec(txtRestante.Text), "###,##0.00") & vbNewLine & vbNewLine
                    strMsg = strMsg + "Será efetuada a Baixa pela ordem dos Títulos Vencidos, do mais antigo para o mais recente. "
                    strMsg = strMsg + "Será gerado um novo título com o valor restante de R$ " & Format(CDec(txtRestante.Text), "###,##0.00")
                    strMsg = strMsg + vbNewLine & vbNewLine & "Confirma o Pagamento dos Títulos?"
                Else
                    strMsg = "Vlr.Líquido: R$ " & Format(CDec(txtTotalLiq.Text), "###,##0.00") & _
                              "   Vlr.Pgto: R$ " & Format(CDec(txtVlrPgto.Text), "###,##0.00") & vbNewLine & vbNewLine
                    strMsg = strMsg + "Será efetuada a Baixa pela ordem dos Títulos Vencidos, do mais antigo para o mais recente."
                    strMsg = strMsg + vbNewLine & vbNewLine & "Confirma o Pagamento dos Títulos?"
                End If
                ' A return of 1 is treated as confirmation; each checked row is matched to its
                ' objTitulos item by the title number held in hidden column 13, and only the first
                ' match is flagged.
                If clsPlugin.MsgBox("Pagamento Titulos", strMsg, "", 0, True) = 1 Then
                    'Tag de marcado
                    For i As Integer = 0 To grdTitulos.RowCount - 1
                        If CBool(grdTitulos.Rows(i).Cells(0).Value) Then
                            For k As Object = 0 To objTitulos.Count - 1
                                If Val(objTitulos(k).fn1_num) = Val(grdTitulos.Rows(i).Cells(13).Value) Then
                                    objTitulos(k).marcado = 1
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' These public fields, plus the marcado flags, are the form's result once it
                    ' closes.
                    vlrPagamento = CDbl(txtVlrPgto.Text)
                    bConfirmou = True
                    Me.Close()
                Else
                    txtVlrPgto.Select()
                    txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                    Exit Sub
                End If
            ElseIf e.KeyCode = Keys.Escape Or e.KeyCode = TeclaSair Then
                If clsPlugin.MsgBox("Pagamento Titulos", "Deseja Realmente Sair e Cancelar a Operação?", "", 0, False) = 1 Then
                    Me.Close()
                Else
                    txtVlrPgto.Select()
                    txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                    Exit Sub
                End If
            ElseIf e.KeyCode = TeclaLimpa Then        'Limpa Texto
                ' Setting the text also fires TextChanged, which recomputes the remainder; it is
                ' recomputed here explicitly as well, giving the full net total as still open.
                txtVlrPgto.Text = "0,00"
                txtVlrPgto.Select()
                txtVlrPgto.SelectionStart = 0
                txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                txtRestante.Text = Format(CDbl(txtTotalLiq.Text) - CDbl(txtVlrPgto.Text), "###,##0.00")
            ElseIf e.KeyCode = TeclaSelTitulo And grdTitulos.SelectedRows.Count > 0 Then
                grdTitulos.Focus()
                If CBool(grdTitulos(0, grdTitulos.SelectedRows(0).Index).Value) Then
                    grdTitulos(0, grdTitulos.SelectedRows(0).Index).Value = False
                Else
                    grdTitulos(0, grdTitulos.SelectedRows(0).Index).Value = True
                End If
                Calcula_Total()
            ElseIf e.KeyCode = TeclaSelTodos And grdTitulos.Rows.Count > 0 Then
                grdTitulos.Focus()
                If bSelecionado = True Then
                    For Each row As DataGridViewRow In grdTitulos.Rows
                        row.Cells(0).Value = False
                        bSelecionado = False
                    Next
                Else
                    For Each row As DataGridViewRow In grdTitulos.Rows
                        row.Cells(0).Value = True
                        bSelecionado = True
                    Next
                End If
                Calcula_Total()
            Else
                ' Any other key sends focus back to the payment box, so typing lands there
                ' whatever control is active.
                If txtVlrPgto.Visible = True And txtVlrPgto.Focused = False Then
                    txtVlrPgto.Focus() : txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so a failed key action leaves the form open in
            ' its current state.
            mdlGeral.CriarLog("Erro: " + ex.Message + " - " + ex.StackTrace, "FrmTitulosCliente", "Calcula_Total", False, False, False)
        End Try
    End Sub


    Private Sub txtVlrPgto_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtVlrPgto.TextChanged
        ' Never lets the box stay empty: assigning "0,00" re-raises TextChanged once with a
        ' non-empty value.
        If txtVlrPgto.Text = "" Then
            txtVlrPgto.Text = "0,00"
            txtVlrPgto.Select()
            txtVlrPgto.SelectionStart = 0
            txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
        End If
        ' Remainder = net total minus payment, updated on every keystroke while both fields parse
        ' as numbers.
        If IsNumeric(txtVlrPgto.Text) And IsNumeric(txtTotalLiq.Text) Then
            txtRestante.Text = Format(CDbl(txtTotalLiq.Text) - CDbl(txtVlrPgto.Text), "###,##0.00")
        End If
    End Sub

    Private Sub grdTitulos_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdTitulos.ColumnHeaderMouseClick
        ' A click on the checkbox column header checks or unchecks all rows; bCalculando is held
        ' True during the loop and must be cleared before Calcula_Total, which would otherwise
        ' exit without doing anything.
        If e.ColumnIndex = 0 Then
            bCalculando = True
            If bSelecionado = True Then
                For Each row As DataGridViewRow In grdTitulos.Rows
                    row.Cells(0).Value = False
                    bSelecionado = False
                Next
            Else
                For Each row As DataGridViewRow In grdTitulos.Rows
                    row.Cells(0).Value = True
                    bSelecionado = True
                Next
            End If
            bCalculando = False
            Calcula_Total()
        Else
            ' Any other header alternates sort direction, using the column's SortMode as the
            ' toggle marker: Programmatic sorts ascending and switches to Automatic, anything else
            ' sorts descending and switches to Programmatic.
            If grdTitulos.Columns(e.ColumnIndex).SortMode = DataGridViewColumnSortMode.Programmatic Then
                grdTitulos.Sort(grdTitulos.Columns(e.ColumnIndex), System.ComponentModel.ListSortDirection.Ascending)
                grdTitulos.Columns(e.ColumnIndex).SortMode = DataGridViewColumnSortMode.Automatic
            Else
                grdTitulos.Sort(grdTitulos.Columns(e.ColumnIndex), System.ComponentModel.ListSortDirection.Descending)
                grdTitulos.Columns(e.ColumnIndex).SortMode = DataGridViewColumnSortMode.Programmatic
            End If
        End If
        grdTitulos.Refresh()
    End Sub

    Private Sub grdTitulos_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdTitulos.CellMouseClick
        ' Only reacts when both the clicked column and the current cell are the checkbox column
        ' and no bulk update is running.
        If e.ColumnIndex = 0 And grdTitulos.CurrentCell.ColumnIndex = 0 And bCalculando = False Then
            If CBool(grdTitulos.Item(grdTitulos.CurrentCell.ColumnIndex, grdTitulos.CurrentCell.RowIndex).Value) Then
                grdTitulos.Item(grdTitulos.CurrentCell.ColumnIndex, grdTitulos.CurrentCell.RowIndex).Value = False
            Else
                grdTitulos.Item(grdTitulos.CurrentCell.ColumnIndex, grdTitulos.CurrentCell.RowIndex).Value = True
            End If
            Calcula_Total()
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds every total from scratch from the checked rows only, so it can be called after any
    ''' change of selection without drift.
    ''' </summary>
    Private Sub Calcula_Total()
        Try
            Dim clsPlugin As New clsPlugin
            ' Prevents nested runs, since the changes made below can lead back into handlers that
            ' call this method.
            If bCalculando = True Then
                Exit Sub
            End If
            bCalculando = True
            txtJurosVal.Text = "0,00"
            txtMultaVal.Text = "0,00"
            txtDescVal.Text = "0,00"
            txtTotal.Text = "0,00"
            txtTotalLiq.Text = "0,00"
            txtMultaPerc.Text = "0,00"
            txtDescPerc.Text = "0,00"
            Dim r As Long
            Dim iQtdTitulos As Integer
            iQtdTitulos = 0
            For r = 0 To grdTitulos.RowCount - 1
                If CBool(grdTitulos.Rows(r).Cells(0).Value) Then
                    ' Columns summed: 11 interest, 12 fine, 8 discount, 7 gross, 10 net; each
                    ' running total lives in its text box and is parsed and reformatted on every
                    ' row.
                    txtJurosVal.Text = Format(CDec(txtJurosVal.Text) + CDec(grdTitulos.Rows(r).Cells(11).Value), "###,##0.00")
                    txtMultaVal.Text = Format(CDec(txtMultaVal.Text) + CDec(grdTitulos.Rows(r).Cells(12).Value), "###,##0.00")
                    txtDescVal.Text = Format(CDec(txtDescVal.Text) + CDec(grdTitulos.Rows(r).Cells(8).Value), "###,##0.00")
                    txtTotal.Text = Format(CDec(txtTotal.Text) + CDec(grdTitulos.Rows(r).Cells(7).Value), "###,##0.00")
                    txtTotalLiq.Text = Format(CDec(txtTotalLiq.Text) + CDec(grdTitulos.Rows(r).Cells(10).Value), "###,##0.00")
                    iQtdTitulos = iQtdTitulos + 1
                End If
            Next
            ' Percentages are relative to the gross total with three decimals, e.g. a fine of 5,00
            ' on a gross of 200,00 gives 2,500; skipped when nothing is checked to avoid dividing
            ' by zero.
            If Not CDec(txtTotal.Text) = 0 Then
                txtMultaPerc.Text = Format((CDec(txtMultaVal.Text) / CDec(txtTotal.Text)) * 100, "###,##0.000")
                txtDescPerc.Text = Format((CDec(txtDescVal.Text) / CDec(txtTotal.Text)) * 100, "###,##0.000")
            End If
            If txtVlrPgto.Text = "" Then
                txtVlrPgto.Text = "0,00"
                txtVlrPgto.Select()
                txtVlrPgto.SelectionStart = 0
                txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
            End If
            If IsNumeric(txtVlrPgto.Text) And IsNumeric(txtTotalLiq.Text) Then
                txtRestante.Text = Format(CDbl(txtTotalLiq.Text) - CDbl(txtVlrPgto.Text), "###,##0.00")
            End If
            lblTotal.Text = "Qtd. de Títulos: " & Format(iQtdTitulos, "000") & _
                  " - Total Líquido: R$ " & Format(CDec(txtTotalLiq.Text), "###,##0.00")
            ' The payment proposal is reset to the new net total, so any partial value typed
            ' earlier is lost whenever the selection changes, and the remainder becomes 0,00.
            txtVlrPgto.Text = txtTotalLiq.Text
            txtRestante.Text = Format(CDbl(txtTotalLiq.Text) - CDbl(txtVlrPgto.Text), "###,##0.00")
            txtVlrPgto.Select()
            txtVlrPgto.Focus()
            txtVlrPgto.SelectionLength = Len(txtVlrPgto.Text)
            ' Cleared only on the success path; if an exception is logged first, the flag stays
            ' True.
            bCalculando = False
            grdTitulos.Refresh()
            Me.Refresh()
        Catch ex As Exception
            mdlGeral.CriarLog("Erro: " + ex.Message + " - " + ex.StackTrace, "FrmTitulosCliente", "Calcula_Total", False, False, False)
        End Try
    End Sub
    Private Sub grdTitulos_CellMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdTitulos.CellMouseDoubleClick
        ' Double-clicking any data cell, not only the checkbox, toggles that row's selection.
        If e.ColumnIndex >= 0 And e.RowIndex >= 0 Then
            If CBool(grdTitulos.Item(0, grdTitulos.CurrentCell.RowIndex).Value) Then
                grdTitulos.Item(0, grdTitulos.CurrentCell.RowIndex).Value = False
            Else
                grdTitulos.Item(0, grdTitulos.CurrentCell.RowIndex).Value = True
            End If
            Calcula_Total()
        End If
    End Sub
    Private Sub grdTitulos_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdTitulos.KeyDown
        If (e.KeyCode = TeclaSelTodos And grdTitulos.Rows.Count > 0) Then
        ElseIf (e.KeyCode = TeclaSelTitulo And grdTitulos.SelectedRows.Count > 0) Then
        End If
    End Sub

    ''' <summary>
    ''' Appends one grid row per title and accumulates totals; returns True on success, while on an
    ''' exception it logs and returns False, leaving rows already added in the grid.
    ''' </summary>
    Private Function ProcessarTitulos_Grid() As Boolean
        Dim r As Long

        Try
            For Each obj In objTitulos
                ' A title with retorno = 1 stops the loading, so it and every title after it are
                ' left out.
                If obj.retorno = 1 Then 'Erro
                    Exit For
                End If
                ' Interest and fine parameters are read from the first title only and assumed to
                ' apply to all.
                If r = 0 Then
                    bJuros = obj.PAR_Juros
                    bMulta = obj.PAR_Multa
                    iTipoJuros = obj.PAR_TipoJuros
                    iTipoMulta = obj.PAR_TipoMulta
                    If IsNumeric(obj.PAR_VlrJuros) Then
                        cValorJuros = obj.PAR_VlrJuros
                    End If
                    If IsNumeric(obj.PAR_VlrMulta) Then
                        cValorMulta = obj.PAR_VlrMulta
                    End If
                End If
                ' Row layout: 0 checkbox (starts checked), 1 document, 2 installment, 3 company, 4
                ' type, 5 issue date, 6 due date, 7 gross, 8 discounts, 9 additions, 10 net, 11
                ' interest, 12 fine, 13 title number.
                Dim Linha As New DataGridViewRow()
                Linha.CreateCells(grdTitulos)
                Linha.Cells(0).Value = 1   'marcado
                Linha.Cells(1).Value = obj.fn1_doc
                Linha.Cells(2).Value = Format(CInt(obj.fn1_parc), "00")
                Linha.Cells(3).Value = Format(CInt(obj.fn1_empresa), "000")
                Linha.Cells(4).Value = obj.descricaoTipoTitulo
                ' Only the first ten characters are kept, dropping any time part before converting
                ' to a date.
                Linha.Cells(5).Value = CDate(Mid(obj.fn1_emissao, 1, 10))
                Linha.Cells(6).Value = CDate(Mid(obj.fn1_vencreal, 1, 10))
                ' Amounts arrive with "." as decimal separator and are switched to "," before
                ' conversion, matching the comma format the form uses, e.g. "12.50" becomes 12,50.
                Linha.Cells(7).Value = CDec(Format(CDec(Replace(obj.bruto, ".", ",")), "###,##0.00"))
                Linha.Cells(8).Value = CDec(Format(CDec(Replace(obj.descontos, ".", ",")), "###,##0.00"))
                Linha.Cells(9).Value = CDec(Format(CDec(Replace(obj.acrescimos, ".", ",")), "###,##0.00"))
                Linha.Cells(10).Value = CDec(Format(CDec(Replace(obj.liquido, ".", ",")), "###,##0.00"))
                Linha.Cells(11).Value = CDec(Format(CDec(Replace(obj.taxa, ".", ",")), "###,##0.00"))
                Linha.Cells(12).Value = CDec(Format(CDec(Replace(obj.vMulta, ".", ",")), "###,##0.00"))
                Linha.Cells(13).Value = CInt(obj.fn1_num)
                'fn1_num------------------------ 14 colunas começa em 0
                grdTitulos.Rows.Add(Linha)
                txtJurosVal.Text = Format(CDec(txtJurosVal.Text) + CDec(Replace(obj.taxa, ".", ",")), "###,##0.00")
                txtMultaVal.Text = Format(CDec(txtMultaVal.Text) + CDec(Replace(obj.vMulta, ".", ",")), "###,##0.00")
                txtDescVal.Text = Format(CDec(txtDescVal.Text) + CDec(Replace(obj.descontos, ".", ",")), "###,##0.00")
                ' Overwritten on each pass, so it ends showing the rate of the last title loaded.
                txtJurosPerc.Text = Format(CDec(Replace(obj.PAR_VlrJuros, ".", ",")), "###,##0.00")
                txtTotal.Text = Format(CDec(txtTotal.Text) + CDec(Replace(obj.bruto, ".", ",")), "###,##0.00")
                txtTotalLiq.Text = Format(CDec(txtTotalLiq.Text) + CDec(Replace(obj.liquido, ".", ",")), "###,##0.00")
                ' Overdue titles are shown in red.
                If obj.vencido = 1 Then
                    grdTitulos.Rows(grdTitulos.Rows.Count - 1).DefaultCellStyle.ForeColor = Drawing.Color.Red
                End If
                r = r + 1
            Next
            If Not CDec(txtTotal.Text) = 0 Then
                txtMultaPerc.Text = Format((CDec(txtMultaVal.Text) / CDec(txtTotal.Text)) * 100, "###,##0.000")
                txtDescPerc.Text = Format((CDec(txtDescVal.Text) / CDec(txtTotal.Text)) * 100, "###,##0.000")
            End If
            ' The count here is every loaded row, since all start checked; Calcula_Total later
            ' counts only checked rows.
            lblTotal.Text = "Qtd. de Títulos: " & Format(grdTitulos.Rows.Count, "000") & _
                  " - Total Líquido: R$ " & Format(CDec(txtTotalLiq.Text), "###,##0.00")
            txtVlrPgto.Text = txtTotalLiq.Text
            txtRestante.Text = Format(CDbl(txtTotalLiq.Text) - CDbl(txtVlrPgto.Text), "###,##0.00")
            ProcessarTitulos_Grid = True
        Catch ex As Exception
            mdlGeral.CriarLog("Erro: " + ex.Message + " - " + ex.StackTrace, "FrmTitulosCliente", "ProcessarTitulos_Grid", False, False, False)
            Return False
        End Try
    End Function

#Region "Calcular_Juros"
    ''' <summary>
    ''' Returns the interest on Valor for the days between Vencimento and dataBaixa, with Juros as a
    ''' monthly percentage; nothing is charged unless the delay exceeds lCarencia, but once it does,
    ''' all days count.
    ''' </summary>
    Public Function Calcular_Juros(Valor As Decimal, Vencimento As String, Juros As Decimal, dataBaixa As Date) As Decimal
        Dim DataDif As Integer

        Try
            ' Type 0 or above 3 falls back to linear (1); negative types reach the Else branch and
            ' yield zero.
            If iTipoJuros = 0 Or iTipoJuros > 3 Then
                iTipoJuros = 1 'Se não informar, ou for maior que 3 colocar Padrão Linear
            End If
            ' The result starts as zero, which is what a zero rate, a delay within the grace
            ' period or a logged exception returns.
            Calcular_Juros = "0,00"
            If Juros = 0 Then
                Exit Function
            End If
            If IsDate(dataBaixa) Then
                DataDif = DateDiff("D", Vencimento, dataBaixa)
            Else
                DataDif = DateDiff("D", Vencimento, Format(Now, "yyyy-MM-dd"))
            End If

            ' Linear: daily rate is the monthly rate divided by 30, e.g. 1000,00 at 3% for 45 days
            ' gives 1000 × 3 / 100 / 30 × 45 = 45,00.
            If iTipoJuros = 1 Then
                If DataDif > lCarencia Then
                    Calcular_Juros = Format(((((Valor * Juros) / 100) / 30) * (DataDif)), "###,##0.00")
                End If

            ElseIf iTipoJuros = 2 Then
                If DataDif > lCarencia Then
                    Calcular_Juros = Format(((Valor * 100) / (100 - Juros)), "###,##0.00")
                    Calcular_Juros = Format(Calcular_Juros - Valor, "###,##0.00")
                End If

            ElseIf iTipoJuros = 3 Then
                If DataDif > lCarencia Then
                    Dim nPeriodosMul As Decimal
                    Dim FracMes As Decimal
                    ' E.g. 45 days give FracMes 1,5; where Val yields the whole part 1, diferenca
                    ' is 0,5 and compounding uses one period.
                    FracMes = DataDif / 30
                    nPeriodosMul = FracMes
                    Dim diferenca As Decimal
                    diferenca = FracMes - Val(FracMes)
                    If FracMes - Val(FracMes) > 0 Then
                        nPeriodosMul = Val(nPeriodosMul)
                    End If
                    ' Continuing the example with 1000,00 at 2%: 1000 × 1,02 = 1020,00, plus 1020
                    ' × 2 × 0,5 / 100 = 10,20, gives 1030,20, so interest 30,20.
                    Calcular_Juros = Format(Valor * (((1 + Juros / 100) ^ (nPeriodosMul))), "###,##0.00")
                    If diferenca > 0 Then
                        Calcular_Juros = clsPlugin.Moeda(Calcular_Juros + ((Calcular_Juros * (Juros * (diferenca))) / 100), 2)
                    End If
                    Calcular_Juros = Format(Calcular_Juros - Valor, "###,##0.00")
                End If
            Else
                tecla_invalida = True
            End If
        Catch ex As Exception
            mdlGeral.CriarLog("Erro: " + ex.Message + " - " + ex.StackTrace, "FrmTitulosCliente", "Calcula_Total", False, False, False)
        End Try
    End Function

#End Region

#Region "Calcula valor multa"
    ''' <summary>
    ''' Returns the fine for an overdue value: a percentage of valor_ when fin_tipo_multa_ is 1,
    ''' otherwise the fixed fin_valor_multa_; zero when fines are off or the due date has not
    ''' passed.
    ''' </summary>
    Public Function fl_ValorMulta(ByVal valor_ As Double, ByVal vencimento_ As Date,
                                ByVal lCarencia_ As Boolean, Optional ByVal fn1_num_ As Long = -1, Optional ByVal fn1_parcela_ As Long = -1,
                                Optional ByVal fin_multa_ As Integer = 0, Optional ByVal fin_valor_multa_ As Double = 0, Optional ByVal fin_tipo_multa_ As Integer = 0,
                                Optional fin_lCarencia_ As Integer = 0) As Double
        Try
            Dim retorno As Double, valor_multa_ As Double
            retorno = 0
            valor_multa_ = fin_valor_multa_

            'Total + Data de carencia
            If lCarencia_ Then
                ' With grace enabled, the due date is pushed forward by fin_lCarencia_ days before
                ' checking whether it has passed.
                vencimento_ = DateAdd("d", fin_lCarencia_, vencimento_)
            End If

            'Calcular total multa
            If fin_multa_ <> 0 And vencimento_ < Format(Now, "yyyy-MM-dd") Then
                If fin_tipo_multa_ = 1 Then 'é percentual
                    retorno = ((valor_multa_ * valor_) / 100)
                Else
                    retorno = valor_multa_
                End If
            End If
            ' On an exception the error is logged and the function returns zero.
            fl_ValorMulta = retorno
        Catch ex As Exception
            mdlGeral.CriarLog("Erro: " + ex.Message + " - " + ex.StackTrace, "FrmTitulosCliente", "Calcula_Total", False, False, False)
        End Try
    End Function

#End Region

End Class
