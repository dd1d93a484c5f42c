' Plain data holder for one sale line: its identifiers, name, categories, quantity and value
' totals.
Namespace Meliuz
Public Class Product

#Region "Properties"

    Public Property ean_id As String
    Public Property sku_id As String
    Public Property name As String
    ''' <summary>
    ''' Starts as an empty list, so it is not Nothing unless reassigned; its entries are untyped
    ''' Object.
    ''' </summary>
    Public Property categories As New List(Of Object)
    Public Property quantity As Double
    Public Property measurement_unit As String
    Public Property unit_value As Double
    Public Property total_discount_value As Double
    Public Property total_extra_value As Double
    Public Property total_commission_value As Double
    Public Property total_value As Double
    Public Property status As String

#End Region

End Class
End Namespace
