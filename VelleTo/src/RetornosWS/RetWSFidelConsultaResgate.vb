' Reply whose fdl_TPResgate and fdl_baixado are integers, while fdl_pontosatual, fdl_pontosreal
' and fdl_faixas come as text, so any arithmetic on them needs a conversion first.
Imports System.Runtime.Serialization
Imports System.Windows.Forms


Namespace RetornosWS
<DataContract()>
Public Class retWSFidelConsultaResgate

    <DataMember()>
    Public fdl_TPResgate As Integer
    <DataMember()>
    Public fdl_pontosatual As String
    <DataMember()>
    Public fdl_pontosreal As String
    <DataMember()>
    Public fdl_faixas As String
    <DataMember()>
    Public fdl_baixado As Integer

End Class
End Namespace
