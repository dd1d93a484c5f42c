#Region "Imports"

Imports VelleTo.NFeLib.AcessoDados

#End Region

Namespace NFeLib.Notas
''' <summary>
''' A purchase invoice read from its XML (NFeImportXml) or from the portal's page
''' (PortalImportHtml): header, items, batches, bills, parties and transport.
''' </summary>
Public Class NFeBase
    Public Property NFeCab As NFeCab
    Public Property NFeItens As List(Of NFeItens)
    Public Property NFeProdLotes As List(Of NFeProdLotes)
    Public Property Emitente As Classes.Emitente
    Public Property Destinatario As Classes.Destinatario
    Public Property NFeBoletos As List(Of NFeBoletos)
    Public Property Transportadora As Classes.Transportadora
    Public Property Transporte As NFeTransporte
End Class

''' <summary>
''' Invoice header; FieldNFe names the ICMSTot tag of each total.
''' </summary>
Public Class NFeCab
    <Field(IsPrimaryKey:=True)>
    Public Property ChaveNFe As String
    Public Property NumNF As String
    Public Property SerieNF As String
    Public Property DataEmissao As Date
    Public Property InfAdicionais As String
    <Field(FieldNFe:="vBC")>
    Public Property ValorBCIcms As Decimal
    <Field(FieldNFe:="vICMS")>
    Public Property ValorIcms As Decimal
    <Field(FieldNFe:="vBCST")>
    Public Property ValorBCSubstTrib As Decimal
    <Field(FieldNFe:="vST")>
    Public Property ValorIcmsSubstTrib As Decimal
    <Field(FieldNFe:="vProd")>
    Public Property ValorProd As Decimal
    <Field(FieldNFe:="vFrete")>
    Public Property ValorFrete As Decimal
    <Field(FieldNFe:="vSeg")>
    Public Property ValorSeguro As Decimal
    <Field(FieldNFe:="vDesc")>
    Public Property ValorDesconto As Decimal
    <Field(FieldNFe:="vIPI")>
    Public Property ValorIpi As Decimal
    <Field(FieldNFe:="vOutro")>
    Public Property ValorOutro As Decimal
    <Field(FieldNFe:="vNF")>
    Public Property TotalNF As Decimal
End Class

''' <summary>
''' Invoice item (det); FieldNFe names the prod, ICMS and IPI tags (IPI ones prefixed "IPI").
''' </summary>
Public Class NFeItens
    Public Property ChaveNFE As String
    Public Property NumNF As String
    Public Property SeqItem As Integer
    <Field(FieldNFe:="cProd")>
    Public Property CodProdFornec As String
    <Field(FieldNFe:="cEAN")>
    Public Property CodBarra As String
    <Field(FieldNFe:="xProd")>
    Public Property DescrProdFornec As String
    <Field(FieldNFe:="NCM")>
    Public Property CodNCM As String
    <Field(FieldNFe:="CFOP")>
    Public Property CFOP As String
    <Field(FieldNFe:="uCom")>
    Public Property UniComer As String
    <Field(FieldNFe:="qCom")>
    Public Property QtdComer As Decimal
    <Field(FieldNFe:="vProd")>
    Public Property ValorProd As Decimal
    <Field(FieldNFe:="vFrete")>
    Public Property ValorFrete As Decimal
    <Field(FieldNFe:="vSeg")>
    Public Property ValorSeguro As Decimal
    <Field(FieldNFe:="vDesc")>
    Public Property ValorDesconto As Decimal
    <Field(FieldNFe:="vOutro")>
    Public Property ValorOutro As Decimal
    <Field(FieldNFe:="CST")>
    Public Property CST As String
    <Field(FieldNFe:="modBC")>
    Public Property ModBCIcms As String
    <Field(FieldNFe:="pRedBC")>
    Public Property PercRedBCIcms As Decimal
    <Field(FieldNFe:="vBC")>
    Public Property ValorBCIcms As Decimal
    <Field(FieldNFe:="pICMS")>
    Public Property AliquotaIcms As Decimal
    <Field(FieldNFe:="vICMS")>
    Public Property ValorIcms As Decimal
    <Field(FieldNFe:="vBCST")>
    Public Property ValorBCSubstTrib As Decimal
    <Field(FieldNFe:="pICMSST")>
    Public Property AliquotaIcmsSubstTrib As Decimal
    <Field(FieldNFe:="vICMSST")>
    Public Property ValorIcmsSubstTrib As Decimal
    <Field(FieldNFe:="IPIpIPI")>
    Public Property IpiAliquota As Decimal
    <Field(FieldNFe:="IPIvIPI")>
    Public Property IpiValor As Decimal
End Class

''' <summary>
''' Medicine batch of an item (prod/med).
''' </summary>
Public Class NFeProdLotes
    Public Property ChaveNFe As String
    Public Property NumNF As String
    Public Property SeqItem As Integer
    Public Property CodProdFornec As String
    Public Property CodBarra As String
    Public Property CodProduto As Integer
    <Field(FieldNFe:="nLote")>
    Public Property NumLote As String
    <Field(FieldNFe:="qLote")>
    Public Property QuantLote As Integer
    <Field(FieldNFe:="dFab")>
    Public Property DataFabr As Date
    <Field(FieldNFe:="dVal")>
    Public Property DataValidade As Date
    <Field(FieldNFe:="vPMC")>
    Public Property PrecoMaximo As Decimal
End Class

''' <summary>
''' One bill of the invoice (cobr/dup).
''' </summary>
Public Class NFeBoletos
    Public Property ChaveNFe As String
    Public Property DataEmissao As Date
    Public Property NumParcela As Integer
    <Field(FieldNFe:="vDup")>
    Public Property Valor As Decimal
    <Field(FieldNFe:="dVenc")>
    Public Property Vencimento As Date
End Class

''' <summary>
''' Freight mode and volumes (transp/vol).
''' </summary>
Public Class NFeTransporte
    Public Property ModFrete As String
    <Field(FieldNFe:="qVol")>
    Public Property QtdVolume As Integer
    <Field(FieldNFe:="esp")>
    Public Property Especie As String
    <Field(FieldNFe:="marca")>
    Public Property Marca As String
    <Field(FieldNFe:="pesoL")>
    Public Property PesoLiquido As Decimal
    <Field(FieldNFe:="pesoB")>
    Public Property PesoBruto As Decimal
End Class
End Namespace
