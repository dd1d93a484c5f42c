' Plain data holder for one payment: its method, amounts, installment count and card details.
Namespace Meliuz
Public Class Payment

#Region "Properties"

    Public Property method As String
    Public Property value As Double
    ''' <summary>
    ''' Defaults to zero when never set.
    ''' </summary>
    Public Property installments As Integer
    Public Property authorization_code As String
    Public Property bin As String
    Public Property brand As String
    Public Property paid_value As Double
    Public Property change_value As Double

#End Region

End Class
End Namespace
