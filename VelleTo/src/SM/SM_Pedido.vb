' Plain data classes that describe an order. Pedido is the top-level class and holds the customer,
' the item lines and the payments, and each payment carries its card transactions as Transaco
' entries. None of the classes has logic or validation, so values are kept exactly as assigned.
' Amounts, quantities, dates and times are all stored as text, which callers must parse
' themselves.
Namespace SM
    ''' <summary>
    ''' Customer record. The cpf, cnpj, rg and ie fields are independent strings, and no rule here
    ''' ties them to tipo.
    ''' </summary>
    Public Class Cliente
        Public Property id As String
        Public Property nome As String
        Public Property email As String
        Public Property cpf As String
        Public Property cnpj As String
        Public Property rg As String
        Public Property ie As String
        Public Property tipo As String
        Public Property publicidadeEmail As Boolean
        Public Property publicidadeSms As Boolean
        Public Property dataNascimento As String
        Public Property genero As String
        Public Property telefoneCelular As String
        Public Property telefoneFixo As String
        ''' <summary>
        ''' Stays Nothing until assigned, so code that reads addresses should check for Nothing
        ''' before iterating.
        ''' </summary>
        Public Property enderecos As Endereco()
    End Class

    ''' <summary>
    ''' One order line. Quantities and prices are strings, so totals need parsing, and valorTotal is
    ''' not computed here from quantidade and valor.
    ''' </summary>
    Public Class Item
        Public Property id As String
        Public Property [index] As String
        Public Property codigo As String
        Public Property codigoLoja As String
        Public Property pesoVariavel As Boolean
        Public Property codigoBarra As String
        Public Property plu As String
        Public Property produto As String
        Public Property observacao As String
        Public Property quantidade As String
        Public Property quantidade3 As String
        Public Property valor As String
        Public Property valorTotal As String
        ''' <summary>
        ''' Booleans default to False, so both flags read False when they are not set.
        ''' </summary>
        Public Property indisponivel As Boolean
        Public Property desistencia As Boolean
    End Class

    Public Class Transaco
        Public Property bandeira As String
        Public Property inicioCartao As String
        Public Property fimCartao As String
        Public Property adquirente As String
        Public Property transactionCode1 As String
        Public Property transactionCode2 As String
        Public Property valor As String
        Public Property dataHora As String
    End Class

    ''' <summary>
    ''' A payment entry. Nothing here checks that the transacoes amounts add up to valor.
    ''' </summary>
    Public Class Pagamento
        Public Property id As String
        Public Property nome As String
        Public Property valor As String
        Public Property tipo As String
        Public Property transacoes As Transaco()
    End Class

    ''' <summary>
    ''' Order header. The data, hora and dataHora fields are stored separately with no check that
    ''' they agree, and the same is true of the scheduling start and end fields.
    ''' </summary>
    Public Class Pedido
        Public Property idLoja As String
        Public Property codigo As String
        Public Property codigoLoja As String
        Public Property data As String
        Public Property hora As String
        Public Property dataHora As String
        Public Property agendamentoDataInicio As String
        Public Property agendamentoHoraInicio As String
        Public Property agendamentoDataFim As String
        Public Property agendamentoHoraFim As String
        Public Property entrega As Boolean
        Public Property cpfNaNota As Boolean
        Public Property status As String
        Public Property statusDescricao As String
        Public Property quantidadeItemUnico As String
        Public Property valorMercado As String
        Public Property valorConveniencia As String
        Public Property valorEntrega As String
        Public Property valorRetirada As String
        Public Property valorTroco As String
        Public Property valorDesconto As String
        Public Property valorTotal As String
        Public Property valorCorrigido As String
        Public Property parceiro As Parceiro
        Public Property plataforma As String
        Public Property enderecoEntrega As EnderecoEntrega
        Public Property cupom As Cupom
        Public Property loja As Loja
        Public Property cliente As Cliente
        ''' <summary>
        ''' Both arrays are Nothing until assigned, so an order without lines or payments may hold
        ''' Nothing instead of an empty array.
        ''' </summary>
        Public Property items As Item()
        Public Property pagamentos As Pagamento()
    End Class
End Namespace
