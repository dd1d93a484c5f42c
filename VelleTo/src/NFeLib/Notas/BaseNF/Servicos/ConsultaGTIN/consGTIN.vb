Imports System.Xml.Serialization

Namespace NFeLib.Notas.BaseNF.Servicos.ConsultaGTIN

    ''' <summary>
    ''' Pedido da consulta GTIN (ccgConsGtin); a resposta é retConsGTIN.
    ''' </summary>
    <XmlRoot("consGTIN", [Namespace]:="http://www.portalfiscal.inf.br/nfe")>
    Public Class consGTIN

        <XmlAttribute>
        Property versao As String
        Property GTIN As String

    End Class
End Namespace
