''' <summary>
''' Lists the items passed in through ObjItens in the dtgItens grid, and closes when one of two
''' configured keys is pressed. Load reads both key codes from teclado.txt before filling the grid
''' with one row per item, so ObjItens must be set before the form is shown.
''' </summary>
Public Class FrmItensInvalidos
    ''' <summary>
    ''' Must hold VelleTo.SM.Item elements, because any other element type fails the For Each cast.
    ''' Nothing leaves the grid empty.
    ''' </summary>
    Public ObjItens As Object
    Dim TeclaEnter As String
    Dim TeclaSair As String

    Private Sub FrmItensInvalidos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim v_path As String = Replace(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase), "file:\", "")
        Dim PathAtual As String = AppPath
        Dim v_teclado As String = PathAtual & "\teclado.txt"
        Dim v_indispositivo As String = PathAtual & "\pdvlinx.ini"
        ' The keys are read from the "Teclas" section and are compared as numeric key codes; the
        ' defaults 13 and 27 are the Enter and Escape values of Keys.
        TeclaEnter = mdlGeral.LeINI("Teclas", "Entra", "13", v_teclado)
        TeclaSair = mdlGeral.LeINI("Teclas", "sair", "27", v_teclado)

        If Not ObjItens Is Nothing Then
            For Each i As VelleTo.SM.Item In ObjItens
                Dim newRow As New DataGridViewRow
                newRow.CreateCells(Me.dtgItens)
                ' The cells are found by column name, so the designer column names must match. The
                ' barcode is converted to Long and padded to thirteen digits, so 789123 becomes
                ' 0000000789123.
                newRow.Cells(dtgItens.Columns.Item("codbar").Index).Value = Format(CType(i.codigoBarra, Long), "0000000000000")
                newRow.Cells(dtgItens.Columns.Item("codloja").Index).Value = i.codigoLoja
                newRow.Cells(dtgItens.Columns.Item("descricao").Index).Value = i.produto
                Me.dtgItens.Rows.Add(newRow)
            Next
        End If

    End Sub

    Private Sub FrmItensInvalidos_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Both keys close the form in the same way, and a non-numeric value in the INI file makes
        ' Convert.ToInt32 throw here.
        If Convert.ToInt32(e.KeyCode) = Convert.ToInt32(TeclaSair) Then Me.Close()
        If Convert.ToInt32(e.KeyCode) = Convert.ToInt32(TeclaEnter) Then Me.Close()
    End Sub

End Class
