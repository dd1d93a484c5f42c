' Status reply in which every flag, count and time comes as text, including CONTPEND_EXEC and the
' CONTAUTO settings, so callers convert them before comparing. Restriction details are the one
' nested object, a RestricoesDto, kept apart from the PossuiRestricao text flag.
Imports System.Runtime.Serialization
Imports LinearEstruturaXML

Namespace RetornosWS

    <DataContract()>
    Public Class retWSConsultaStatusOperarcional
        <DataMember()>
        Public Property status As String
        <DataMember()>
        Public Property internet As String
        <DataMember()>
        Public Property VersaoVelleTo As String

        <DataMember()>
        Public Property CONTPEND_EXEC As String
        <DataMember()>
        Public Property CONTAUTO_HABILITADO As String
        <DataMember()>
        Public Property CONTAUTO_TIME As String

        <DataMember()>
        Public Property PossuiRestricao As String
        <DataMember()>
        Public Property CONTAUTOPDV_TIME As String

        <DataMember()>
        Public Property Restricoes As RestricoesDto
    End Class

End Namespace
