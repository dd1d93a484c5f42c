''' <summary>
''' XML file kinds are numbered 1 through 6 in declaration order, and Contingencia is set to 9.
''' </summary>
Public Class TipoArquivoEnum
    Enum TipoArquivoXML
        Autorizacao = 1
        Cancelamento
        Pendente
        CancelamentoPendente
        Inutilizacao
        Denegado
        Contingencia = 9
    End Enum
End Class
