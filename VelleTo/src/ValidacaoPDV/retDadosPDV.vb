' Data shapes for the PDV validation result. retDadosPDV wraps one clsDadosPDV, which nests the
' license, company and numbering-range objects alongside the register identity and a blocking flag
' with its message. Each nested property starts as a new instance, so it is not Nothing unless it
' is replaced.
Namespace ValidacaoPDV

''' <summary>
''' ComClass exposes this class to COM; only the two outer classes carry that attribute.
''' </summary>
<ComClass()>
Public Class retDadosPDV
    Public Property dadospdv As New clsDadosPDV
End Class

<ComClass()>
Public Class clsDadosPDV

    Public Property licenca As New LicencaPDV
    Public Property empresapdv As New EmpresaPDV
    Public Property faixanumeracaopdv As New FaixaNumeracaoPDV

    Public Property Caixa As String
    Public Property IPLocal As String
    Public Property SerialHD As String

    Public Property Impedimento As Boolean
    Public Property MensagemImpedimento As String
End Class

Public Class EmpresaPDV

    Public Property Filial As Integer
    Public Property CNPJ As String
    Public Property CSC As String
    Public Property idToken As Integer
    Public Property Status_Emp As Integer

End Class

Public Class FaixaNumeracaoPDV

    Public Property FaixaInicio As Long
    Public Property FaixaFinal As Long
    Public Property SerieFaixa As Int32
    Public Property NumeracaoAtual As Long
    Public Property Status_FxN As Integer
    Public Property NumeracaoRVAtual As Long
    Public Property NumeracaoRVRetornoWS As Long
End Class


Public Class LicencaPDV

    Public Property Licenca As String
    Public Property NumeroSerieCaixa As String
    Public Property Licenca_Data As String
    Public Property Data_Validade As String
    Public Property Status_Lic As Integer
End Class

End Namespace
