''' <summary>
''' Rejection data kept while pending and contingency notes are resolved.
''' </summary>
Public Class DadosRej
End Class
