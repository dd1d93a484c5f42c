' Plain data class carrying user and key as strings.
Namespace SM
Public Class Login
    Public Property user As String
    Public Property key As String

End Class
End Namespace
