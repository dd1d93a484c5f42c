Namespace RetornosWS
    ''' <summary>
    ''' A file-rebuild request from the WSLinear server (api/RecriarArquivo); status goes back as
    ''' TypeStatus.
    ''' </summary>
    Public Class retRecriarArquivoDados
        Public Property id As Long
        Public Property loja As Integer
        Public Property caixa As Integer
        Public Property serie As Integer
        Public Property numeroNFCe As Long
        Public Property rv As Long
        Public Property data As DateTime
        Public Property tipo_recriar As Integer
        Public Property status As Integer
        Public Property situacao As String
        Public Property pdv_logs_procs As String
    End Class

    ''' <summary>
    ''' Values of retRecriarArquivoDados.status that the server reads (1 done, 0 failed).
    ''' </summary>
    Public Enum TypeStatus
        retRecriar_Erro = 0
        retRecriar_Sucesso = 1
    End Enum
End Namespace
