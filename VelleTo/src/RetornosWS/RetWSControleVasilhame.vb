' Reply carrying a Resposta text plus the Caixa and Loja it refers to, all three kept as strings
' rather than numbers.
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports VelleTo.RetornosWS

Namespace RetornosWS
<DataContract()>
Public Class retWSControleVasilhame

    <DataMember()>
    Public Property Resposta As String
    <DataMember()>
    Public Property Caixa As String
    <DataMember()>
    Public Property Loja As String


End Class
End Namespace
