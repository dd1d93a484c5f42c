' Holds a Login under login, created with each new instance.
Namespace SM
Public Class DadosLogin
    Public Property login As New Login

End Class
End Namespace
