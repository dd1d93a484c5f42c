' Reply holding data, hora and a combined datetime as unparsed strings, which callers must parse
' themselves.
Imports System.Runtime.Serialization
Imports System.Windows.Forms


Namespace RetornosWS
<DataContract()>
Public Class retWSDataHora
    <DataMember()>
    Public Property data As String
    <DataMember()>
    Public Property hora As String
    <DataMember()>
    Public Property datetime As String

End Class
End Namespace
