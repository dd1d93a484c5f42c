Imports ImpressoraNF

''' <summary>
''' PrinterID receipt printer, called by clsPrinterIDNF. The printer itself is the device stand-in
''' ImpressoraNF.ImpressoraVirtual; calls return 1 when done.
''' </summary>
Public Module mdlPrinterIDNF

    Private Const Modelo As String = "PrinterID"

    ''' <summary>
    ''' Worker of clsPrinterIDNF.ImprimirXMLVenda; sets iRetTrImp (1 printed, 2 error).
    ''' </summary>
    Public Sub ImprimirXMLNFCePrinterID(params As Object)
        iRetTrImp = mdlBematechNF.ImprimirCupom(Modelo, params)
    End Sub

    Public Function AbrirPorta(porta As String) As Integer
        Return If(ImpressoraVirtual.Abrir(Modelo, porta), 1, 0)
    End Function

    Public Function FecharPorta() As Integer
        Return If(ImpressoraVirtual.Fechar(), 1, 0)
    End Function

    Public Function ImprimirTexto(strTexto As String) As Integer
        Return If(ImpressoraVirtual.Imprimir(Modelo, strTexto), 1, 0)
    End Function

    Public Function AcionarGuilhotina() As Integer
        Return If(ImpressoraVirtual.Cortar(Modelo), 1, 0)
    End Function

    Public Function Status_gaveta() As Integer
        Return ImpressoraVirtual.StatusGaveta()
    End Function

    Public Function ImprimirCodigoQR(dados As String) As Integer
        Return If(ImpressoraVirtual.ImprimirQRCode(Modelo, dados), 1, 0)
    End Function

    Public Function FormataTX(Texto As String, TpoLtra As Integer, Italic As Integer, Sublin As Integer, Expand As Integer, Enfat As Integer) As Integer
        Return ImprimirTexto(Texto)
    End Function

    Public Function AbrirGaveta(QtdPinagem As Integer) As Integer
        Return If(ImpressoraVirtual.AbrirGaveta(Modelo), 1, 0)
    End Function

End Module
