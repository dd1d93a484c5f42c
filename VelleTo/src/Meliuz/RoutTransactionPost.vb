' Wraps a list of transactions, which starts empty rather than Nothing.
Namespace Meliuz
Public Class RoutTransactionPost
    Public Property transactions As New List(Of Transaction)
End Class
End Namespace
