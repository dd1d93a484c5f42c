' Groups one order's date text, header, items and payments; the header and both lists are created
' on construction, so they start non-null.
Namespace SM
Public Class DadosPeidido

    Public Property dt_pedido As String
    Public Property header As New DadosHeader
    Public Property items As New List(Of DadosItem)
    Public Property pgtos As New List(Of DadosPgtos)


End Class
End Namespace
