' Pairs each of fdl_ultpontuacao and fdl_ultresgate with its own date field, and adds
' fdl_pontosatual and fdl_pontosexpirar. Every field is a string, so dates and point counts reach
' callers unparsed.
Imports System.Runtime.Serialization
Imports System.Windows.Forms


Namespace RetornosWS
<DataContract()>
Public Class retWSFidelExtrato

    <DataMember()>
    Public fdl_ultpontuacao As String
    <DataMember()>
    Public fdl_ultpontuacaodata As String
    <DataMember()>
    Public fdl_ultresgate As String
    <DataMember()>
    Public fdl_ultresgatedata As String
    <DataMember()>
    Public fdl_pontosatual As String
    <DataMember()>
    Public fdl_pontosexpirar As String

End Class
End Namespace
