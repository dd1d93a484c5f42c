' Data class with user, key, salt and secret strings and a usuario created on construction.
Namespace SM
Public Class retLogin
    Public Property user As String
    Public Property key As String
    Public Property salt As String
    Public Property secret As String
    Public Property usuario As New usuario
End Class
End Namespace
