' Plain data holder pairing a cnpj with a company name.
Namespace Meliuz
Public Class Industry
    Public Property cnpj As String

    Public Property company_name As String

End Class
End Namespace
