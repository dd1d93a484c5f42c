' JSON data shapes for a token exchange, promotion lookups with their products and barcodes, and
' point-of-sale sale records with items and payment lines. Newtonsoft.Json attributes control
' which members are serialized. Some nested objects are created up front, so callers can read or
' add to them without null checks.
Imports Newtonsoft.Json

Namespace ePromo
Public Class clsRetToken
    #Region "Declares Variables"
    ''' <summary>
    ''' Created up front, so reading `content.token` on a new instance does not fail; a deserializer
    ''' can still replace it.
    ''' </summary>
    Public Property content As New Content
    #End Region
End Class

Public Class Content
    #Region "Declares Variables"
    Public Property token As String
    Public Property idUsuario As Integer
    Public Property idParceiro As Integer
    Public Property nome As String
    Public Property email As String
    Public Property idEmpresa As String
    Public Property validoDe As String
    Public Property validoAte As String
    ''' <summary>
    ''' The `contatos` object is created up front, but its two lists stay Nothing until they are
    ''' assigned.
    ''' </summary>
    Public Property contatos As New contatos
    Public Property expiraEm As String
    #End Region
End Class

Public Class clsToken
    #Region "Declares Variables"
    Public Property codigoAcesso As String
    Public Property senhaAcesso As String
    #End Region
End Class

Public Class CodigoBarras
    #Region "Declares Variables"
    Public Property numero As String
    Public Property numeroGlobal As Boolean
    #End Region
End Class

Public Class contatos
    #Region "Declares Variables"
    ''' <summary>
    ''' By default, Newtonsoft.Json binds JSON keys to property names case-insensitively, so
    ''' renaming this property changes which field it reads.
    ''' </summary>
    Public Property forncedores As List(Of Integer)
    Public Property clientes As List(Of Integer)
    #End Region
End Class

Public Class Finalizadoras
    #Region "Declares Variables"
    Public Property descricao As String
    Public Property total As Decimal
    Public Property desconto As Decimal
    Public Property acrescimo As Decimal
    #End Region
End Class

Public Class Produto
    #Region "Declares Variables"
    ''' <summary>
    ''' `JsonIgnore` keeps `id` out of both writing and reading JSON, so only code sets it.
    ''' </summary>
    <JsonIgnore()>
    Public Property id As String
    Public Property descricaoVenda As String
    Public Property codigoReferenciaErp As String
    ''' <summary>
    ''' This holds a list of barcode objects, whereas `ProdutoVenda.codigoBarras` is a single
    ''' string.
    ''' </summary>
    Public Property codigoBarras As List(Of CodigoBarras)
    #End Region
End Class

Public Class ProdutoVenda

    Public Property descricaoVenda As String
    ''' <summary>
    ''' This is a `Long` here, unlike the string in `Produto`, so a non-numeric reference cannot be
    ''' bound.
    ''' </summary>
    Public Property codigoReferenciaERP As Long
    Public Property codigoBarras As String
    Public Property quantidade As Decimal
    Public Property precoUnitario As Decimal
    Public Property totalDesconto As Decimal
    Public Property total As Decimal
    Public Property descontoExclusivo As Boolean
    Public Property cancelado As Boolean

End Class

Public Class Promocoes

    Public Property id As String
    ''' <summary>
    ''' Prices, percentages and dates are kept as strings, and nothing here parses them.
    ''' </summary>
    Public Property precoVenda As String
    Public Property precoPromocao As String
    Public Property percentualDesconto As String
    Public Property dataInicio As String
    Public Property dataTermino As String
    Public Property unidadeVenda As String
    Public Property produto As Produto
    Public Property codigoFamiliaErp As String
    Public Property numero As String
    Public Property tipoPromocao As String
    Public Property promocaoDaRede As Boolean

End Class
Public Class retEpromo
    Public Property cliente As Cliente
    Public Property promocoes As List(Of Promocoes)
    Public Property message As String
    Public Property StatusCode As String

    ''' <summary>
    ''' Creating `cliente` here gives new instances a non-null client, while `promocoes` stays
    ''' Nothing until assigned.
    ''' </summary>
    Sub New()
        cliente = New Cliente()
    End Sub
End Class
''' <summary>
''' Carries only the `message` and `StatusCode` members of `retEpromo`, without the client and
''' promotions payload.
''' </summary>
Public Class retEpromo_Error

    Public Property message As String
    Public Property StatusCode As String

End Class
Public Class VendaPDV
    Public Property cnpjEmpresa As String
    Public Property cpfCliente As String
    Public Property dataVenda As String
    Public Property horaVenda As String
    Public Property numeroCupom As Long
    Public Property numeroCaixa As Integer
    Public Property operador As Integer
    Public Property quantidadeItens As Integer
    Public Property quantidadeItensComDesconto As Integer
    Public Property quantidadeItensComDescontoExclusivo As Integer
    Public Property totalBruto As Decimal
    Public Property totalDesconto As Decimal
    Public Property totalDescontoExclusivo As Decimal
    Public Property totalDescontoNaoExclusivo As Decimal
    Public Property totalOutrosDescontos As Decimal
    Public Property totalAcrescimos As Decimal
    Public Property totalLiquido As Decimal
    ''' <summary>
    ''' Both lists are created up front, so items can be added with `Add` without first assigning a
    ''' list.
    ''' </summary>
    Public Property produtos As New List(Of ProdutoVenda)
    Public Property finalizadoras As New List(Of Finalizadoras)
End Class
End Namespace
