Imports ImpressoraNF

''' <summary>
''' Elgin I9/I7 printer, called by ClsElginNF. The printer itself is the device stand-in
''' ImpressoraNF.ImpressoraVirtual; as with the vendor library, 0 means done.
''' </summary>
Public Module mdlElginNF

    Private Const Modelo As String = "Elgin"

    Public Function AbreConexaoImpressora(tipo As Integer, modeloImp As String, conexao As String, parametro As Integer) As Integer
        Return If(ImpressoraVirtual.Abrir(Modelo, conexao), 0, 1)
    End Function

    Public Function FechaConexaoImpressora() As Integer
        Return If(ImpressoraVirtual.Fechar(), 0, 1)
    End Function

    Public Function ImpressaoTexto(dados As String, posicao As Integer, stilo As Integer, tamanho As Integer) As Integer
        Return If(ImpressoraVirtual.Imprimir(Modelo, dados), 0, 1)
    End Function

    Public Function Corte(avanco As Integer) As Integer
        Return If(ImpressoraVirtual.Cortar(Modelo), 0, 1)
    End Function

    Public Function AbreGavetaElgin() As Integer
        Return If(ImpressoraVirtual.AbrirGaveta(Modelo), 0, 1)
    End Function

    Public Function StatusImpressora(param As Integer) As Integer
        Return ImpressoraVirtual.StatusGaveta()
    End Function

End Module
