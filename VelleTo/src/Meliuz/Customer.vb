' Plain data holder for a customer's contact details and tax identifiers.
Namespace Meliuz
Public Class Customer

#Region "Properties"

    Public Property phone_number As Object
    Public Property cpf As String
    Public Property cnpj As String
    Public Property email As String

#End Region

End Class
End Namespace
