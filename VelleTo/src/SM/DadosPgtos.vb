' Declares the payment entry type listed in DadosPeidido.pgtos; it has no members.
Namespace SM
Public Class DadosPgtos
End Class
End Namespace
