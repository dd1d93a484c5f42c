' clsBuscaPedido holds a Ping, whose request carries tipoSistema and pedido_codigo_loja, plus a
' retLogin. Nested objects are created with their parent.
Namespace SM
Public Class clsBuscaPedido

    Public Property Ping As New Ping
    Public Property login As New retLogin

End Class

Public Class Ping
    Public Property request As New request
End Class

Public Class request
    Public Property tipoSistema As String
    Public Property pedido_codigo_loja As String
End Class

Public Class usuario
    Public Property id_usuario As String
    Public Property login As String
End Class

End Namespace
