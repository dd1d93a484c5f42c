Namespace ePromo
    ''' <summary>
    ''' Customer part of the ePromo reply (retEpromo.cliente).
    ''' </summary>
    Public Class Cliente
        Public Property cpf As String
        Public Property nome As String
    End Class
End Namespace
