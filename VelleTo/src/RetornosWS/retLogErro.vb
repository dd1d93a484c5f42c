' Error-log record for one failure. It holds idPDV, the error numero and descricao, and the linha,
' modulo and rotina where it occurred, plus usuario, data, hora, nomecomputador, versao and obs.
' Every field is a string, including numero, linha, data and hora, so callers format numbers and
' dates before filling it.
Imports System.Runtime.Serialization
Imports System.Windows.Forms

Namespace RetornosWS
<DataContract()>
Public Class retLogErro

    <DataMember()>
    Public Property idPDV As String

    <DataMember()>
    Public Property numero As String

    <DataMember()>
    Public Property descricao As String

    <DataMember()>
    Public Property linha As String

    <DataMember()>
    Public Property modulo As String

    <DataMember()>
    Public Property rotina As String

    <DataMember()>
    Public Property usuario As String

    <DataMember()>
    Public Property data As String

    <DataMember()>
    Public Property hora As String

    <DataMember()>
    Public Property nomecomputador As String

    <DataMember()>
    Public Property versao As String

    <DataMember()>
    Public Property obs As String

End Class


End Namespace
