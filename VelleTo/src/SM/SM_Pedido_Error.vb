' Error reply fields. Because id is an Object, it can hold a value of any type.
Namespace SM
    Public Class SM_Pedido_Error
        Public Property codigo As String
        Public Property descricao As String
        Public Property [message] As String
        Public Property id As Object
    End Class
End Namespace
