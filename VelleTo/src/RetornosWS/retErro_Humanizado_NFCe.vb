' Error reply pairing a MensagemHumanizada text with a GerarContingencia flag, both strings. The
' same two fields also appear in retWsLinear.
Imports System.Runtime.Serialization
Imports System.Windows.Forms

Namespace RetornosWS
<DataContract()>
Public Class retErro_Humanizado_NFCe


    <DataMember()>
    Public Property GerarContingencia As String


    <DataMember()>
    Public Property MensagemHumanizada As String


End Class
End Namespace
