' RetPedido pairs a RetRequest, which stays Nothing until assigned, with a response list of
' DadosPeidido that starts empty.
Namespace SM
Public Class RetPedido
    Public Property request As RetRequest
    Public Property response As New List(Of DadosPeidido)
End Class

Public Class RetRequest
    Public Property is_api_service As String
    Public Property tiposistema As String
    Public Property id_usuario As String
    Public Property id_loja As String
    Public Property pedido_codigo_loja As String
End Class
End Namespace
