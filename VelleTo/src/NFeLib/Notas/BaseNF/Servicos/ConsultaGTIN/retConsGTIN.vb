' Maps the retConsGTIN response in the NF-e namespace onto a class whose public properties
' XmlSerializer fills by element name.
Imports System.Xml.Serialization

Namespace NFeLib.Notas.BaseNF.Servicos.ConsultaGTIN

    ''' <summary>
    ''' Estrutura base para a consulta GTIN
    ''' </summary>
    ''' <remarks></remarks>
    <XmlRoot("retConsGTIN", [Namespace]:="http://www.portalfiscal.inf.br/nfe", DataType:="string")>
    Public Class retConsGTIN

        Public Sub New()

        End Sub

        ''' <summary>
        ''' versao comes from an attribute of the root; each other property comes from a child
        ''' element of the same name.
        ''' </summary>
        <XmlAttribute>
        Property versao As String
        Property verAplic As String
        Property cStat As String
        Property xMotivo As String
        Property dhResp As String
        Property GTIN As String
        Property tpGTIN As String
        Property xProd As String
        Property NCM As String
        Property CEST As String


    End Class
End Namespace
