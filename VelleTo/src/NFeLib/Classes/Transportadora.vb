Namespace NFeLib.Classes
''' <summary>
''' Carrier; adds nothing to Pessoa and maps exactly its fields.
''' </summary>
Public Class Transportadora
    Inherits Pessoa
End Class
End Namespace
