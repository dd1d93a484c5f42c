<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmTitulosCliente
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.grdTitulos = New System.Windows.Forms.DataGridView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtDataVencimento = New System.Windows.Forms.MaskedTextBox()
        Me.txtJurosPerc = New System.Windows.Forms.TextBox()
        Me.txtJurosVal = New System.Windows.Forms.TextBox()
        Me.txtMultaPerc = New System.Windows.Forms.TextBox()
        Me.txtMultaVal = New System.Windows.Forms.TextBox()
        Me.txtDescPerc = New System.Windows.Forms.TextBox()
        Me.txtDescVal = New System.Windows.Forms.TextBox()
        Me.txtTotal = New System.Windows.Forms.TextBox()
        Me.txtTotalLiq = New System.Windows.Forms.TextBox()
        Me.txtVlrPgto = New System.Windows.Forms.TextBox()
        Me.txtRestante = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblTotal = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblCliente = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.lblOpcao = New System.Windows.Forms.Label()
        Me.chkMarcado = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.cNumeroDoc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cParc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cFilial = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tipo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cDtEmissao = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cVencto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cBruto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cDesconto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cAcrescimo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cLiquido = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cvlrMulta = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cJuros = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.fn1_num = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.grdTitulos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'grdTitulos
        '
        Me.grdTitulos.AllowUserToAddRows = False
        Me.grdTitulos.AllowUserToDeleteRows = False
        Me.grdTitulos.AllowUserToOrderColumns = True
        Me.grdTitulos.AllowUserToResizeColumns = False
        Me.grdTitulos.AllowUserToResizeRows = False
        Me.grdTitulos.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdTitulos.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grdTitulos.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
        Me.grdTitulos.BackgroundColor = System.Drawing.Color.LightGray
        Me.grdTitulos.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdTitulos.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdTitulos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdTitulos.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.chkMarcado, Me.cNumeroDoc, Me.cParc, Me.cFilial, Me.tipo, Me.cDtEmissao, Me.cVencto, Me.cBruto, Me.cDesconto, Me.cAcrescimo, Me.cLiquido, Me.cvlrMulta, Me.cJuros, Me.fn1_num})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdTitulos.DefaultCellStyle = DataGridViewCellStyle2
        Me.grdTitulos.EnableHeadersVisualStyles = False
        Me.grdTitulos.GridColor = System.Drawing.SystemColors.ButtonShadow
        Me.grdTitulos.Location = New System.Drawing.Point(7, 73)
        Me.grdTitulos.MultiSelect = False
        Me.grdTitulos.Name = "grdTitulos"
        Me.grdTitulos.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Arial Narrow", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdTitulos.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdTitulos.RowHeadersVisible = False
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdTitulos.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdTitulos.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdTitulos.Size = New System.Drawing.Size(961, 375)
        Me.grdTitulos.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label2.Location = New System.Drawing.Point(237, 14)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 19)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Juros (%)"
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label3.Location = New System.Drawing.Point(333, 14)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 19)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Juros($)"
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label4.Location = New System.Drawing.Point(424, 14)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(124, 19)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Multa/Acrés(%)"
        '
        'Label5
        '
        Me.Label5.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label5.Location = New System.Drawing.Point(554, 14)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(117, 19)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Multa/Acrés($)"
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label6.Location = New System.Drawing.Point(696, 14)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(78, 19)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Desc.(%)"
        '
        'Label7
        '
        Me.Label7.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label7.Location = New System.Drawing.Point(797, 15)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(71, 19)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "Desc.($)"
        '
        'Label8
        '
        Me.Label8.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label8.Location = New System.Drawing.Point(99, 75)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(93, 19)
        Me.Label8.TabIndex = 8
        Me.Label8.Text = "Total Bruto"
        '
        'Label9
        '
        Me.Label9.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label9.Location = New System.Drawing.Point(263, 75)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(108, 19)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "Total Líquido"
        '
        'Label10
        '
        Me.Label10.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(472, 75)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(130, 19)
        Me.Label10.TabIndex = 10
        Me.Label10.Text = "Valor Pgto/Sinal"
        '
        'Label12
        '
        Me.Label12.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label12.Location = New System.Drawing.Point(696, 75)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(160, 19)
        Me.Label12.TabIndex = 12
        Me.Label12.Text = "Restante Em Aberto"
        '
        'Label13
        '
        Me.Label13.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label13.Location = New System.Drawing.Point(66, 15)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(126, 19)
        Me.Label13.TabIndex = 13
        Me.Label13.Text = "Dt. Pagto/Baixa"
        '
        'txtDataVencimento
        '
        Me.txtDataVencimento.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtDataVencimento.BackColor = System.Drawing.Color.LightGray
        Me.txtDataVencimento.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDataVencimento.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataVencimento.Location = New System.Drawing.Point(58, 40)
        Me.txtDataVencimento.Mask = "00/00/0000"
        Me.txtDataVencimento.Name = "txtDataVencimento"
        Me.txtDataVencimento.ReadOnly = True
        Me.txtDataVencimento.Size = New System.Drawing.Size(145, 30)
        Me.txtDataVencimento.TabIndex = 5
        Me.txtDataVencimento.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtDataVencimento.ValidatingType = GetType(Date)
        '
        'txtJurosPerc
        '
        Me.txtJurosPerc.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtJurosPerc.BackColor = System.Drawing.Color.LightGray
        Me.txtJurosPerc.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtJurosPerc.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtJurosPerc.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.txtJurosPerc.Location = New System.Drawing.Point(230, 40)
        Me.txtJurosPerc.Name = "txtJurosPerc"
        Me.txtJurosPerc.ReadOnly = True
        Me.txtJurosPerc.Size = New System.Drawing.Size(86, 30)
        Me.txtJurosPerc.TabIndex = 17
        Me.txtJurosPerc.Text = "0,000"
        Me.txtJurosPerc.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtJurosVal
        '
        Me.txtJurosVal.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtJurosVal.BackColor = System.Drawing.Color.LightGray
        Me.txtJurosVal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtJurosVal.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtJurosVal.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.txtJurosVal.Location = New System.Drawing.Point(322, 40)
        Me.txtJurosVal.Name = "txtJurosVal"
        Me.txtJurosVal.ReadOnly = True
        Me.txtJurosVal.Size = New System.Drawing.Size(84, 30)
        Me.txtJurosVal.TabIndex = 18
        Me.txtJurosVal.Text = "0,00"
        Me.txtJurosVal.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtMultaPerc
        '
        Me.txtMultaPerc.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtMultaPerc.BackColor = System.Drawing.Color.LightGray
        Me.txtMultaPerc.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtMultaPerc.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMultaPerc.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.txtMultaPerc.Location = New System.Drawing.Point(441, 40)
        Me.txtMultaPerc.Name = "txtMultaPerc"
        Me.txtMultaPerc.ReadOnly = True
        Me.txtMultaPerc.Size = New System.Drawing.Size(98, 30)
        Me.txtMultaPerc.TabIndex = 19
        Me.txtMultaPerc.Text = "0,000"
        Me.txtMultaPerc.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtMultaVal
        '
        Me.txtMultaVal.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtMultaVal.BackColor = System.Drawing.Color.LightGray
        Me.txtMultaVal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtMultaVal.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMultaVal.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.txtMultaVal.Location = New System.Drawing.Point(558, 41)
        Me.txtMultaVal.Name = "txtMultaVal"
        Me.txtMultaVal.ReadOnly = True
        Me.txtMultaVal.Size = New System.Drawing.Size(98, 30)
        Me.txtMultaVal.TabIndex = 20
        Me.txtMultaVal.Text = "0,00"
        Me.txtMultaVal.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtDescPerc
        '
        Me.txtDescPerc.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtDescPerc.BackColor = System.Drawing.Color.LightGray
        Me.txtDescPerc.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDescPerc.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDescPerc.ForeColor = System.Drawing.Color.Green
        Me.txtDescPerc.Location = New System.Drawing.Point(691, 41)
        Me.txtDescPerc.Name = "txtDescPerc"
        Me.txtDescPerc.ReadOnly = True
        Me.txtDescPerc.Size = New System.Drawing.Size(92, 30)
        Me.txtDescPerc.TabIndex = 21
        Me.txtDescPerc.Text = "0,000"
        Me.txtDescPerc.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtDescVal
        '
        Me.txtDescVal.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtDescVal.BackColor = System.Drawing.Color.LightGray
        Me.txtDescVal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDescVal.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDescVal.ForeColor = System.Drawing.Color.Green
        Me.txtDescVal.Location = New System.Drawing.Point(789, 41)
        Me.txtDescVal.Name = "txtDescVal"
        Me.txtDescVal.ReadOnly = True
        Me.txtDescVal.Size = New System.Drawing.Size(89, 30)
        Me.txtDescVal.TabIndex = 22
        Me.txtDescVal.Text = "0,00"
        Me.txtDescVal.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtTotal
        '
        Me.txtTotal.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtTotal.BackColor = System.Drawing.Color.LightGray
        Me.txtTotal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTotal.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTotal.Location = New System.Drawing.Point(58, 97)
        Me.txtTotal.Name = "txtTotal"
        Me.txtTotal.ReadOnly = True
        Me.txtTotal.Size = New System.Drawing.Size(145, 30)
        Me.txtTotal.TabIndex = 1
        Me.txtTotal.Text = "0,00"
        Me.txtTotal.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtTotalLiq
        '
        Me.txtTotalLiq.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtTotalLiq.BackColor = System.Drawing.Color.LightGray
        Me.txtTotalLiq.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTotalLiq.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTotalLiq.ForeColor = System.Drawing.Color.Navy
        Me.txtTotalLiq.Location = New System.Drawing.Point(230, 97)
        Me.txtTotalLiq.Name = "txtTotalLiq"
        Me.txtTotalLiq.ReadOnly = True
        Me.txtTotalLiq.Size = New System.Drawing.Size(175, 30)
        Me.txtTotalLiq.TabIndex = 2
        Me.txtTotalLiq.Text = "0,00"
        Me.txtTotalLiq.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtVlrPgto
        '
        Me.txtVlrPgto.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtVlrPgto.BackColor = System.Drawing.Color.White
        Me.txtVlrPgto.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtVlrPgto.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtVlrPgto.Location = New System.Drawing.Point(441, 96)
        Me.txtVlrPgto.Name = "txtVlrPgto"
        Me.txtVlrPgto.Size = New System.Drawing.Size(215, 30)
        Me.txtVlrPgto.TabIndex = 1
        Me.txtVlrPgto.Text = "0,00"
        Me.txtVlrPgto.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtRestante
        '
        Me.txtRestante.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtRestante.BackColor = System.Drawing.Color.LightGray
        Me.txtRestante.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRestante.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRestante.ForeColor = System.Drawing.Color.Black
        Me.txtRestante.Location = New System.Drawing.Point(691, 96)
        Me.txtRestante.Name = "txtRestante"
        Me.txtRestante.ReadOnly = True
        Me.txtRestante.Size = New System.Drawing.Size(187, 30)
        Me.txtRestante.TabIndex = 4
        Me.txtRestante.Text = "0,00"
        Me.txtRestante.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.AutoSize = True
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.txtRestante)
        Me.GroupBox1.Controls.Add(Me.txtVlrPgto)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtTotalLiq)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtTotal)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtDescVal)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txtDescPerc)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.txtMultaVal)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtMultaPerc)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.txtJurosVal)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtJurosPerc)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtDataVencimento)
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GroupBox1.Location = New System.Drawing.Point(7, 533)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(961, 146)
        Me.GroupBox1.TabIndex = 27
        Me.GroupBox1.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.lblTotal)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 487)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(961, 46)
        Me.GroupBox2.TabIndex = 28
        Me.GroupBox2.TabStop = False
        '
        'lblTotal
        '
        Me.lblTotal.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTotal.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTotal.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblTotal.Location = New System.Drawing.Point(5, 16)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.Size = New System.Drawing.Size(950, 27)
        Me.lblTotal.TabIndex = 0
        Me.lblTotal.Text = "Qtd. de Títulos: 000  -  Total Líquido: R$ 0,00" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.lblTotal.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.lblCliente)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 3)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(961, 48)
        Me.GroupBox3.TabIndex = 29
        Me.GroupBox3.TabStop = False
        '
        'lblCliente
        '
        Me.lblCliente.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCliente.Font = New System.Drawing.Font("Arial", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCliente.Location = New System.Drawing.Point(6, 8)
        Me.lblCliente.Name = "lblCliente"
        Me.lblCliente.Size = New System.Drawing.Size(944, 37)
        Me.lblCliente.TabIndex = 0
        Me.lblCliente.Text = "CÓDIGO - NOME DO CLIENTE"
        Me.lblCliente.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label11
        '
        Me.Label11.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Arial", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Red
        Me.Label11.Location = New System.Drawing.Point(4, 451)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(308, 16)
        Me.Label11.TabIndex = 30
        Me.Label11.Text = "Títulos vencidos estão destacados em Vermelho."
        '
        'Label15
        '
        Me.Label15.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label15.Font = New System.Drawing.Font("Arial", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.Location = New System.Drawing.Point(518, 451)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(450, 33)
        Me.Label15.TabIndex = 31
        Me.Label15.Text = "Informe o valor e tecle ENTER para pagar. Seta cima/baixo para visualizar mais tí" & _
    "tulos. ESC para cancelar operação."
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblOpcao
        '
        Me.lblOpcao.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblOpcao.Font = New System.Drawing.Font("Arial", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOpcao.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblOpcao.Location = New System.Drawing.Point(4, 54)
        Me.lblOpcao.Name = "lblOpcao"
        Me.lblOpcao.Size = New System.Drawing.Size(537, 16)
        Me.lblOpcao.TabIndex = 32
        Me.lblOpcao.Text = "Duplo clique na linha do registro ou tecla de Seleção, para marcar/desmarcar Títul" & _
    "os."
        '
        'chkMarcado
        '
        Me.chkMarcado.FillWeight = 50.76145!
        Me.chkMarcado.HeaderText = "M"
        Me.chkMarcado.Name = "chkMarcado"
        Me.chkMarcado.ReadOnly = True
        '
        'cNumeroDoc
        '
        Me.cNumeroDoc.FillWeight = 163.8111!
        Me.cNumeroDoc.HeaderText = "Nr. Doc"
        Me.cNumeroDoc.Name = "cNumeroDoc"
        Me.cNumeroDoc.ReadOnly = True
        '
        'cParc
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.cParc.DefaultCellStyle = DataGridViewCellStyle5
        Me.cParc.FillWeight = 62.47127!
        Me.cParc.HeaderText = "Parc."
        Me.cParc.Name = "cParc"
        Me.cParc.ReadOnly = True
        '
        'cFilial
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.cFilial.DefaultCellStyle = DataGridViewCellStyle6
        Me.cFilial.FillWeight = 59.79061!
        Me.cFilial.HeaderText = "Filial"
        Me.cFilial.Name = "cFilial"
        Me.cFilial.ReadOnly = True
        '
        'tipo
        '
        Me.tipo.HeaderText = "Tipo"
        Me.tipo.Name = "tipo"
        Me.tipo.ReadOnly = True
        '
        'cDtEmissao
        '
        DataGridViewCellStyle7.Format = "d"
        DataGridViewCellStyle7.NullValue = Nothing
        Me.cDtEmissao.DefaultCellStyle = DataGridViewCellStyle7
        Me.cDtEmissao.FillWeight = 110.5277!
        Me.cDtEmissao.HeaderText = "Emissão"
        Me.cDtEmissao.Name = "cDtEmissao"
        Me.cDtEmissao.ReadOnly = True
        '
        'cVencto
        '
        DataGridViewCellStyle8.Format = "d"
        DataGridViewCellStyle8.NullValue = Nothing
        Me.cVencto.DefaultCellStyle = DataGridViewCellStyle8
        Me.cVencto.FillWeight = 110.5277!
        Me.cVencto.HeaderText = "Vencto."
        Me.cVencto.Name = "cVencto"
        Me.cVencto.ReadOnly = True
        '
        'cBruto
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.cBruto.DefaultCellStyle = DataGridViewCellStyle9
        Me.cBruto.FillWeight = 110.5277!
        Me.cBruto.HeaderText = "Bruto"
        Me.cBruto.Name = "cBruto"
        Me.cBruto.ReadOnly = True
        '
        'cDesconto
        '
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.cDesconto.DefaultCellStyle = DataGridViewCellStyle10
        Me.cDesconto.FillWeight = 110.5277!
        Me.cDesconto.HeaderText = "Desconto"
        Me.cDesconto.Name = "cDesconto"
        Me.cDesconto.ReadOnly = True
        '
        'cAcrescimo
        '
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.cAcrescimo.DefaultCellStyle = DataGridViewCellStyle11
        Me.cAcrescimo.FillWeight = 110.5277!
        Me.cAcrescimo.HeaderText = "Acréscimo"
        Me.cAcrescimo.Name = "cAcrescimo"
        Me.cAcrescimo.ReadOnly = True
        '
        'cLiquido
        '
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.cLiquido.DefaultCellStyle = DataGridViewCellStyle12
        Me.cLiquido.FillWeight = 110.5277!
        Me.cLiquido.HeaderText = "Líquido"
        Me.cLiquido.Name = "cLiquido"
        Me.cLiquido.ReadOnly = True
        '
        'cvlrMulta
        '
        Me.cvlrMulta.HeaderText = "Multa"
        Me.cvlrMulta.Name = "cvlrMulta"
        Me.cvlrMulta.ReadOnly = True
        Me.cvlrMulta.Visible = False
        '
        'cJuros
        '
        Me.cJuros.HeaderText = "Juros"
        Me.cJuros.Name = "cJuros"
        Me.cJuros.ReadOnly = True
        Me.cJuros.Visible = False
        '
        'fn1_num
        '
        Me.fn1_num.HeaderText = "fn1_num"
        Me.fn1_num.Name = "fn1_num"
        Me.fn1_num.ReadOnly = True
        Me.fn1_num.Visible = False
        '
        'FrmTitulosCliente
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(976, 681)
        Me.Controls.Add(Me.lblOpcao)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grdTitulos)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmTitulosCliente"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZenbeZo - Recebimentos de Venda a Prazo"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.grdTitulos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grdTitulos As System.Windows.Forms.DataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtDataVencimento As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtJurosPerc As System.Windows.Forms.TextBox
    Friend WithEvents txtJurosVal As System.Windows.Forms.TextBox
    Friend WithEvents txtMultaPerc As System.Windows.Forms.TextBox
    Friend WithEvents txtMultaVal As System.Windows.Forms.TextBox
    Friend WithEvents txtDescPerc As System.Windows.Forms.TextBox
    Friend WithEvents txtDescVal As System.Windows.Forms.TextBox
    Friend WithEvents txtTotal As System.Windows.Forms.TextBox
    Friend WithEvents txtTotalLiq As System.Windows.Forms.TextBox
    Friend WithEvents txtVlrPgto As System.Windows.Forms.TextBox
    Friend WithEvents txtRestante As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblTotal As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents lblCliente As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents lblOpcao As System.Windows.Forms.Label
    Friend WithEvents chkMarcado As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents cNumeroDoc As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cParc As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cFilial As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents tipo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cDtEmissao As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cVencto As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cBruto As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cDesconto As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cAcrescimo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cLiquido As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cvlrMulta As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cJuros As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents fn1_num As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
