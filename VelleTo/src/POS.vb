' Shows a keyboard-driven pick list whose contents depend on Tipo: POS terminals, acquirers, card
' brands or treasury wallets. Each list is loaded from the database through ClsDAL into an
' ArrayList that is bound to lstPOS. Load reads the key codes from INI files in mdlGeral.AppPath
' and then fills the list, and each selection change copies the chosen item into dadosPOS and
' shows its code in txtPOS. Enter (after ValidaCampos), a double-click or the exit key closes the
' form, leaving bConfirmar and dadosPOS for the caller to read. Tipo, and SerialPINPAD for POS
' lookups, must be set before the form loads.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.IO
Imports System.Data.OleDb
Imports System.Data
Imports System.Security.Cryptography.X509Certificates
Imports CyteDor
Imports CydeRo.Entities

Public Class POS

    ''' <summary>
    ''' Key codes are kept as the text read from the INI files, and POS_KeyDown converts them with
    ''' Convert.ToInt32 on each key press. A value that is not numeric therefore raises an exception
    ''' there, which is logged.
    ''' </summary>
    Dim TeclaEnter As String
    Dim TeclaSair As String
    Dim TeclaCima As String
    Dim TeclaBaixo As String
    Dim teclavalida As Boolean
    Dim TeclaLimpa As String
    Dim TeclaSelTitulo As String
    Dim TeclaSelTodos As String
    Dim clsPlugin As New clsPlugin
    ''' <summary>
    ''' Holds the selected list item, typed only at run time. Its properties (IdPos, SerialPOS,
    ''' IdAuto, Id, Modalidade) are reached by late binding, so the property read must exist on the
    ''' item class for the current Tipo. It is set to Nothing when the user exits.
    ''' </summary>
    Public dadosPOS

    ''' <summary>
    ''' Chooses which list Load builds and which item properties the selection and validation code
    ''' read.
    ''' </summary>
    Public Tipo As clsSatFiscal.TipoDados
    ''' <summary>
    ''' When set and Tipo is POS, restricts the query to that serial and lets Load confirm without
    ''' user input if a row remains.
    ''' </summary>
    Public SerialPINPAD As String
    ''' <summary>
    ''' True only when the form closed by Enter, double-click or the auto-confirm in Load; the
    ''' caller should check it before using dadosPOS.
    ''' </summary>
    Public bConfirmar As Boolean

    Private Sub POS_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try

            Dim strPath As String = Replace(System.IO.Path.
            GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.
            GetName().CodeBase), "file:\", "")   'Retorna o caminho do PLUGIN
            Dim strPluPath As String

            strPluPath = mdlGeral.AppPath
            Dim pathTeclado As String = strPluPath & "\teclado.txt"
            Dim pathPDV As String = strPluPath & "\pdvlinx.ini"

            Me.lblPath.Text = pathTeclado
            ' Defaults are used when a key is absent. Convert.ToInt32 later drops leading zeros,
            ' so "038" compares equal to key code 38.
            TeclaEnter = mdlGeral.LeINI("Teclas", "Entra", "13", pathTeclado)
            TeclaSair = mdlGeral.LeINI("Teclas", "sair", "27", pathTeclado)
            TeclaCima = mdlGeral.LeINI("TECLAS", "Setaparacima", "038", pathTeclado)
            TeclaBaixo = mdlGeral.LeINI("TECLAS", "Setaparabaixo", "040", pathTeclado)
            TeclaLimpa = mdlGeral.LeINI("TECLAS", "Limpar", "076", pathTeclado)
            TeclaSelTitulo = mdlGeral.LeINI("TECLAS", "TeclaSelTitulo", "032", pathPDV)
            TeclaSelTodos = mdlGeral.LeINI("TECLAS", "TeclaSelTodos", "119", pathPDV)

            ' With a serial given, a match ends the dialog at once. Binding the list selects its
            ' first item, so SelectedItems.Count > 0 means the serial was found and was not
            ' filtered out as a PIN pad.
            If Me.Tipo = clsSatFiscal.TipoDados.POS Then

                ListarPOS()

                If SerialPINPAD <> "" And lstPOS.SelectedItems.Count > 0 Then
                    bConfirmar = True
                    Me.Close()
                End If
            End If

            Me.Visible = True

            If Tipo = clsSatFiscal.TipoDados.Adquirente Then
                ListarAuto()
            End If
            If Tipo = clsSatFiscal.TipoDados.Bandeira Then
                ListarBandeira()
            End If
            If Tipo = clsSatFiscal.TipoDados.Carteira_Tesouraria Then
                ListarCarteira_Tesouraria()
            End If

            lblPath.Visible = False
            lblKeycode.Visible = True

            ' Focus only succeeds on a visible, enabled form, hence the check.
            If (Me.Visible) And (Me.Enabled) Then
                Me.Focus()
            End If

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "Load", False, False, False)
        End Try
    End Sub

    Private Sub ListarPOS()
        Dim dal As New ClsDAL
        Dim dt As New DataTable
        Dim oLstPOS As New ArrayList

        Try
            cSql = "SELECT " +
                    "cad.id, " +
                    "cad.descricao, " +
                    " cad.filial, " +
                    " cad.SERIAL," +
                    "aut.tab_desc, " +
                    "aut.ID_ESTABELECIMENTO, " +
                    "aut.GUID, " +
                    "emp.cnpj, "
            cSql += "emp.emp_chvintegrador "
            cSql += "FROM cad_pos cad "
            cSql += "LEFT OUTER JOIN empresa emp ON emp.emp_codigo = cad.filial "
            cSql += "INNER JOIN autorizadoras aut ON cad.cod_autorizadora = aut.id_autorizadora "
            If SerialPINPAD <> "" Then
                ' Single quotes in the serial are doubled so the value stays inside the SQL string
                ' literal.
                cSql += "WHERE cad.serial = '" & Replace(SerialPINPAD, "'", "''") & "'"
            End If

            dt = dal.ExecutaQueryDT(cSql, nomeArquivoPLU)

            For Each dr As DataRow In dt.Rows
                ' Entries whose description mentions PINPAD or PIN PAD are left out, so those
                ' devices are not offered. With a serial filter this can leave the list empty and
                ' stop the auto-confirm in Load.
                If Not (dr("descricao").ToString.Contains("PINPAD") Or dr("descricao").ToString.Contains("PIN PAD")) Then

                    ' The display text pads the id to two digits, e.g. id 7 and descricao Caixa
                    ' give "07 - Caixa". CStr on a DBNull column throws, which ends the loop and
                    ' leaves the list unbound. cnpj and emp_chvintegrador come from the outer join
                    ' and use ToString, so a missing company reads as empty.
                    oLstPOS.Add(New clsItemDataPOS(CStr(dr("id")), CStr(Convert.ToInt32(dr("id")).ToString("00") + " - " & dr("descricao")), CStr(dr("serial")), CStr(dr("id_estabelecimento")), dr("cnpj").ToString, CStr(dr("tab_desc")), dr("emp_chvintegrador").ToString, CStr(dr("guid"))))

                End If
            Next

            ' DataSource is set after the list is complete; binding a non-empty list selects its
            ' first item and raises SelectedValueChanged, which fills txtPOS.
            With Me.lstPOS
                .DisplayMember = "descricao"
                .ValueMember = "id"
                .DataSource = oLstPOS
            End With

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "ListarPOS", False, False, False)
        End Try

    End Sub
    Private Sub ListarAuto()
        Dim dal As New ClsDAL
        Dim dt As New DataTable
        Dim oLstAuto As New ArrayList

        Try
            cSql = "SELECT * from autorizadoras"
            dt = dal.ExecutaQueryDT(cSql, nomeArquivoPLU)

            For Each dr As DataRow In dt.Rows
                ' Same pattern as ListarPOS over every acquirer, with no filter; the code is
                ' padded to two digits.
                oLstAuto.Add(New clsItemDataAuto(CStr(dr("id_autorizadora")),
                                                      CStr(Convert.ToInt32((dr("id_autorizadora"))).ToString("00") + " - " & dr("tab_desc")),
                                                      CStr(dr("GUID")),
                                                      CStr(dr("id_estabelecimento")), CStr(dr("filial"))))

            Next

            With Me.lstPOS
                .DisplayMember = "descricaoAuto"
                .ValueMember = "IdAuto"
                .DataSource = oLstAuto
            End With

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "ListarAuto", False, False, False)
        End Try

    End Sub
    Private Sub ListarBandeira()
        Dim dal As New ClsDAL
        Dim dt As New DataTable
        Dim oListBand As New ArrayList

        Try
            cSql = "SELECT * from Bandeiras"
            dt = dal.ExecutaQueryDT(cSql, nomeArquivoPLU)

            For Each dr As DataRow In dt.Rows
                ' Brand codes are padded to two digits; ValidaCampos later matches the typed code
                ' against each item's ID.
                oListBand.Add(New clsItemDataGen(CStr(dr("id")),
                                                      CStr(dr("Nome")),
                                                      CStr(Convert.ToInt32(dr("id")).ToString("00") + " - " & dr("Nome")), CStr(dr("TipoBandeira"))))

            Next

            With Me.lstPOS
                .DisplayMember = "Nome"
                .ValueMember = "ID"
                .DataSource = oListBand
            End With

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "ListarBandeira", False, False, False)
        End Try

    End Sub

    Private Sub ListarCarteira_Tesouraria()
        Dim dal As New ClsDAL
        Dim dt As New DataTable
        Dim oListCart As New ArrayList

        Try
            cSql = "SELECT * from Carteiras_Tesouraria"
            dt = dal.ExecutaQueryDT(cSql, nomeArquivoPLU)

            For Each dr As DataRow In dt.Rows
                ' Wallet codes are padded to three digits, e.g. 5 gives "005 - " before the name;
                ' the TEF installments and modality travel with the item.
                oListCart.Add(New clsItemData_CarteiraPOS(CStr(dr("cod_carteira")),
                                                      CStr(dr("Nome_carteira")),
                                                      CStr(Convert.ToInt32(dr("cod_carteira")).ToString("000") + " - " & dr("nome_carteira")), CStr(dr("parcelas_tef")), CStr(dr("modalidade_tef"))))

            Next

            With Me.lstPOS
                .DisplayMember = "nome_carteira"
                .ValueMember = "cod_carteira"
                .DataSource = oListCart
            End With

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "ListarCarteira_Tesouraria", False, False, False)
        End Try

    End Sub

    Private Sub lstPOS_SelectedValueChanged(sender As Object, e As EventArgs) Handles lstPOS.SelectedValueChanged
        Try
            ' Runs on every selection change, including the one caused by binding, so dadosPOS
            ' follows the highlighted item.
            dadosPOS = Me.lstPOS.SelectedItem

            If dadosPOS IsNot Nothing Then
                If Tipo = clsSatFiscal.TipoDados.POS Then
                    ' Val then Format normalises the id, e.g. "7" becomes "07".
                    txtPOS.Text = Format(Val(dadosPOS.IdPos), "00")
                    lblKeycode.Text = dadosPOS.SerialPOS.ToString
                End If
                If Tipo = clsSatFiscal.TipoDados.Adquirente Then
                    txtPOS.Text = dadosPOS.IdAuto.ToString
                End If
                If Tipo = clsSatFiscal.TipoDados.Bandeira Then
                    txtPOS.Text = dadosPOS.Id.ToString
                End If
                If Tipo = clsSatFiscal.TipoDados.Carteira_Tesouraria Then
                    txtPOS.Text = dadosPOS.Id.ToString
                    lblKeycode.Text = dadosPOS.Modalidade.ToString
                End If
                ' Selecting the text lets the next digit typed replace the shown code.
                txtPOS.SelectAll()
            End If
        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "SelectedValueChanged", False, False, False)
        End Try
    End Sub

    Private Sub POS_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            'SetaCima
            If Convert.ToInt32(e.KeyCode) = Convert.ToInt32(TeclaCima) Then
                ' The bounds checks stop at the first and last item. With an empty list
                ' SelectedIndex is -1 and Count - 1 is -1, so neither arrow moves.
                If Me.lstPOS.SelectedIndex > 0 Then
                    Me.lstPOS.SelectedIndex -= 1
                End If
            End If

            'SetaBaixo
            If Convert.ToInt32(e.KeyCode) = Convert.ToInt32(TeclaBaixo) Then
                If Me.lstPOS.SelectedIndex < Me.lstPOS.Items.Count - 1 Then
                    Me.lstPOS.SelectedIndex += 1
                End If
            End If

            'Sair
            If Convert.ToInt32(e.KeyCode) = Convert.ToInt32(TeclaSair) Then
                ' Exit discards the selection so the caller sees no item and no confirmation.
                dadosPOS = Nothing
                bConfirmar = False
                Me.Close()
            End If

            'Enter
            If Convert.ToInt32(e.KeyCode) = Convert.ToInt32(TeclaEnter) Then

                ' ValidaCampos returns True when something is wrong, so True keeps the form open.
                If ValidaCampos() Then
                    Exit Sub
                End If

                bConfirmar = True
                Me.Close()

            End If

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "KeyDown", False, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True to mean invalid. Only an empty txtPOS is checked for every Tipo, and the typed
    ''' code is compared against the list only for brands, so for other types Enter confirms the
    ''' highlighted item whatever number was typed. If an exception is logged the function falls
    ''' through and returns False, letting Enter confirm.
    ''' </summary>
    Private Function ValidaCampos() As Boolean
        Try
            If txtPOS.Text = "" Then
                MessageBox.Show("Não foi informado um item da lista, verifique!", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return True
            End If

            If Me.lstPOS.Items.Count > 0 And Me.Tipo = clsSatFiscal.TipoDados.Bandeira Then
                Dim i As Integer
                Dim valido As Boolean = False
                For i = 0 To Me.lstPOS.Items.Count - 1
                    ' Val compares numerically, so typed "07" matches an item whose ID is "7".
                    If Val(Me.lstPOS.Items(i).ID) = Val(txtPOS.Text) Then
                        valido = True
                        Exit For
                    End If
                Next
                If Not valido Then
                    MessageBox.Show("Não foi informado um código da lista, verifique!", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return True
                End If
            End If

        Catch ex As Exception
            CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "POS", "ValidaCampos", False, False, False)
        End Try
    End Function

    ''' <summary>
    ''' Together the two checks let through only the digits 0 to 9 (codes 48 to 57) and backspace
    ''' (code 8). The second check also rejects the other control characters that the first allowed.
    ''' </summary>
    Private Sub txtPOS_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPOS.KeyPress

        If Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
        If Asc(e.KeyChar) <> 8 Then
            If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub lstPOS_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstPOS.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' A double-click confirms without ValidaCampos, using whatever item is highlighted.
    ''' </summary>
    Private Sub lstPOS_DoubleClick(sender As Object, e As EventArgs) Handles lstPOS.DoubleClick
        bConfirmar = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' FindString returns the first item whose display text starts with the given text, or -1 if
    ''' none, in which case the selection is left alone.
    ''' </summary>
    Private Sub SelectlistBoxItemFromKey(ByRef lBox As ListBox, ByVal k As Integer)
        k = Format(k, "00")
        Dim i As Int32 = lBox.FindString(k)
        If i > -1 Then

            lBox.SelectedIndex = i
        End If

    End Sub

    Private Sub txtPOS_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPOS.KeyDown

    End Sub

    ''' <summary>
    ''' Refocuses the form each time it is activated, with the same visibility guard as Load.
    ''' </summary>
    Private Sub POS_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If (Me.Visible) And (Me.Enabled) Then
            Me.Focus()
        End If
    End Sub
End Class
