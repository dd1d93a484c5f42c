' Plain data holder for one transaction, holding its amounts, status and timestamp text together
' with its affiliate, customer, payments and products.
Namespace Meliuz
Public Class Transaction

#Region "Properties"

    Public Property transaction_id As String

    Public Property currency As String

    Public Property value As Double

    Public Property discount_value As Double

    Public Property extra_value As Double

    Public Property commission_value As Double

    Public Property status As String

    Public Property origin As String

    Public Property created_at As String

    Public Property affiliate As New Affiliate

    Public Property customer As Object

    ''' <summary>
    ''' Both this list and products start empty, not Nothing.
    ''' </summary>
    Public Property payments As New List(Of Payment)

    Public Property products As New List(Of Product)

#End Region

End Class
End Namespace
