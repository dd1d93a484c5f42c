' Reply holding a TipoRetorno code, XML payloads as text in RetXML, XmlRetorno and strXmlRetEv,
' and error text in Erros. It also has the GerarContingencia and MensagemHumanizada fields shared
' with retErro_Humanizado_NFCe, plus DataBloqueio, DiasAviso and the CupomVerde fields. All values
' are strings, so callers parse the XML and convert DiasAviso and bRetCupomVerde themselves.
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports VelleTo.RetornosWS

Namespace RetornosWS
<DataContract()>
Public Class retWsLinear

    <DataMember()>
    Public Property TipoRetorno As String

    <DataMember()>
    Public Property RetXML As String


    <DataMember()>
    Public Property XmlRetorno As String


    <DataMember()>
    Public Property Erros As String


    <DataMember()>
    Public Property strXmlRetEv As String

    <DataMember()>
    Public Property GerarContingencia As String


    <DataMember()>
    Public Property MensagemHumanizada As String


    <DataMember()>
    Public Property DataBloqueio As String


    <DataMember()>
    Public Property DiasAviso As String


    <DataMember()>
    Public Property bRetCupomVerde As String


    <DataMember()>
    Public Property CupomVerde As String

End Class

End Namespace
