Namespace RespostaStatus
    ''' <summary>
    ''' Answer of a card payment as the fiscal integrator records it; a slip typed in by hand
    ''' (clsLancPOS.Digitar_POS) fills it from what the operator typed.
    ''' </summary>
    Public Class Integrador
        Public Property Resposta As New RespostaPagamento
    End Class

    Public Class RespostaPagamento
        Public Property InstituicaoFinanceira As String
        Public Property Tipo As Integer
        Public Property CodigoAutorizacao As String
        Public Property CodigoPagamento As String
    End Class
End Namespace
