''' <summary>
''' Entries of the POS form's list (lstPOS), one class per list: POS terminals (cad_pos), card
''' acquirers (autorizadoras), card brands (Bandeiras) and treasury wallets
''' (Carteiras_Tesouraria). The list binds DisplayMember/ValueMember by property name.
''' </summary>
Public Class clsItemDataPOS
    Public Property id As String
    Public Property descricao As String
    Public Property SerialPOS As String
    Public Property IdEstabelecimento As String
    Public Property cnpj As String
    Public Property tab_desc As String
    Public Property chvIntegrador As String
    Public Property guid As String

    Public ReadOnly Property IdPos As String
        Get
            Return id
        End Get
    End Property

    Public Sub New(id As String, descricao As String, serial As String, idEstabelecimento As String, cnpj As String, tabDesc As String, chvIntegrador As String, guid As String)
        Me.id = id
        Me.descricao = descricao
        Me.SerialPOS = serial
        Me.IdEstabelecimento = idEstabelecimento
        Me.cnpj = cnpj
        Me.tab_desc = tabDesc
        Me.chvIntegrador = chvIntegrador
        Me.guid = guid
    End Sub

    Public Overrides Function ToString() As String
        Return descricao
    End Function
End Class

Public Class clsItemDataAuto
    Public Property IdAuto As String
    Public Property DescricaoAuto As String
    Public Property guid As String
    Public Property Estabelecimento As String
    Public Property filial As String

    Public Sub New(idAuto As String, descricaoAuto As String, guid As String, estabelecimento As String, filial As String)
        Me.IdAuto = idAuto
        Me.DescricaoAuto = descricaoAuto
        Me.guid = guid
        Me.Estabelecimento = estabelecimento
        Me.filial = filial
    End Sub

    Public Overrides Function ToString() As String
        Return DescricaoAuto
    End Function
End Class

Public Class clsItemDataGen
    Public Property Id As String
    Public Property Nome As String
    Public Property Descricao As String
    Public Property Tipo As String

    Public Sub New(id As String, nome As String, descricao As String, tipo As String)
        Me.Id = id
        Me.Nome = nome
        Me.Descricao = descricao
        Me.Tipo = tipo
    End Sub

    Public Overrides Function ToString() As String
        Return Descricao
    End Function
End Class

Public Class clsItemData_CarteiraPOS
    Public Property cod_carteira As String
    Public Property nome_carteira As String
    Public Property Descricao As String
    Public Property parcelas As String
    Public Property Modalidade As String

    Public ReadOnly Property Id As String
        Get
            Return cod_carteira
        End Get
    End Property

    Public Sub New(codCarteira As String, nomeCarteira As String, descricao As String, parcelas As String, modalidade As String)
        Me.cod_carteira = codCarteira
        Me.nome_carteira = nomeCarteira
        Me.Descricao = descricao
        Me.parcelas = parcelas
        Me.Modalidade = modalidade
    End Sub

    Public Overrides Function ToString() As String
        Return Descricao
    End Function
End Class
