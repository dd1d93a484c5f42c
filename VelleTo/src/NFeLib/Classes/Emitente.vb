' Adds nothing to Pessoa and inherits all its properties and mappings.
Namespace NFeLib.Classes
Public Class Emitente
    Inherits Pessoa
End Class
End Namespace
