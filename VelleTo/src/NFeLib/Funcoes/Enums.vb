Namespace NFeLib.Funcoes
    ''' <summary>
    ''' Sefaz web services; the member name is what SefazWSUrls.Servico holds.
    ''' </summary>
    Public Enum TipoServico
        NfeStatusServico
        NFeAutorizacao
        NFeRetAutorizacao
        NfeInutilizacao
        RecepcaoEvento
        NfeConsultaProtocolo
        NfeConsultaCadastro
        NfeDownloadNF
        NFeDistribuicaoDFe
    End Enum

    ''' <summary>
    ''' IBGE code of each state (cUF), looked up by the state's letters.
    ''' </summary>
    Public Enum Estado
        RO = 11
        AC = 12
        AM = 13
        RR = 14
        PA = 15
        AP = 16
        [TO] = 17
        MA = 21
        PI = 22
        CE = 23
        RN = 24
        PB = 25
        PE = 26
        AL = 27
        SE = 28
        BA = 29
        MG = 31
        ES = 32
        RJ = 33
        SP = 35
        PR = 41
        SC = 42
        RS = 43
        MS = 50
        MT = 51
        GO = 52
        DF = 53
        AN = 91
    End Enum

    ''' <summary>
    ''' Document kind sent in a registration query (CNPJ, CPF, otherwise IE).
    ''' </summary>
    Public Enum TypeDoc
        CNPJ
        CPF
        IE
    End Enum

    ''' <summary>
    ''' Which address clsPlugin.RetUrl_NFCe returns: 0 the consultation page, otherwise the QR code's.
    ''' </summary>
    Public Enum RetORgaoAmbiente
        CONSULTA = 0
        SEFAZ = 1
    End Enum
End Namespace
