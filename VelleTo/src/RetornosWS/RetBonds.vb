' Data shapes for a bonds and coupon exchange. The token, register and reversal replies each carry
' a success flag as text. The register reply nests its transaction id in retResultTransacion,
' while retResultTransacion_id carries the same id flat beside the flag. LecuponTransaction holds
' a list of LstProducts lines, and LecuponDelTransaction repeats its identifying fields without
' products. The classes hold no logic beyond the LstProducts constructors, so callers fill and
' read the fields directly.
Imports System.Runtime.Serialization
Imports System.Windows.Forms


Namespace RetornosWS
<DataContract()>
Public Class retBondsToken
    <DataMember()>
    Public success As String
    <DataMember()>
    Public result As String

End Class

Public Class retBondsRegister
    <DataMember()>
    Public success As String
    <DataMember()>
    Public result As retResultTransacion
    <DataMember()>
    Public token As String

End Class

<DataContract()>
Public Class retBondsReversal
    <DataMember()>
    Public success As String
    <DataMember()>
    Public token As String

End Class

Public Class retResultTransacion
    <DataMember()>
    Public bonds_transaction_id As String
End Class
Public Class retResultTransacion_id
    <DataMember()>
    Public success As String
    <DataMember()>
    Public bonds_transaction_id As String
End Class

Public Class LecuponTransaction
    <DataMember()>
    Public transactionCode As String
    <DataMember()>
    Public dateTime As String
    <DataMember()>
    Public cpf As String
    <DataMember()>
    Public branch As String
    <DataMember()>
    Public products As New List(Of LstProducts)()

End Class


Public Class LecuponDelTransaction
    <DataMember()>
    Public transactionCode As String
    <DataMember()>
    Public cpf As String
    <DataMember()>
    Public dateTime As String
    <DataMember()>
    Public branch As String
End Class
<DataContract()>
Public Class ret539DadosRemover

    <DataMember()>
    Public Property retorno As Integer
    <DataMember()>
    Public Property strErros As String

End Class


Public Class LstProducts
    <DataMember()>
    Public id As String
    <DataMember()>
    Public price As String
    <DataMember()>
    Public description As String
    <DataMember()>
    Public quantity As String
    <DataMember()>
    Public value As String

    ''' <summary>
    ''' Declaring the two-argument constructor removes the implicit parameterless one, so this empty
    ''' one keeps New LstProducts() valid.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Sets only id and price; description, quantity and value stay Nothing until they are assigned
    ''' separately.
    ''' </summary>
    Public Sub New(_Id As String, _Price As String)
        id = _Id
        price = _Price
    End Sub
End Class
''' <summary>
''' serie, numeroNFCe and chaveNFe each come as an Anterior/Nova pair, so one record holds both the
''' old and the new value of each.
''' </summary>
<DataContract()>
Public Class ret539Dados

    <DataMember()>
    Public Property id As Double

    <DataMember()>
    Public Property loja As Integer

    <DataMember()>
    Public Property caixa As Integer

    <DataMember()>
    Public Property serieAnterior As Integer

    <DataMember()>
    Public Property serieNova As Integer

    <DataMember()>
    Public Property numeroNFCeAnterior As Long

    <DataMember()>
    Public Property numeroNFCeNova As Long

    <DataMember()>
    Public Property rv As Long

    <DataMember()>
    Public Property data As String

    <DataMember()>
    Public Property chaveNFeAnterior As String

    <DataMember()>
    Public Property chaveNFeNova As String

    <DataMember()>
    Public Property tipo_arq As Integer

    <DataMember()>
    Public Property qtdRegs As Integer

    <DataMember()>
    Public Property WsCstat As Integer

End Class


End Namespace
