''' <summary>
''' Kind of block carried by RestricoesDto.bloqueio (same values as the server's restriction rows).
''' </summary>
Public Enum TipoBloqueioEnum
    Desabilitado = 0
    Bloquear = 1
    Avisar = 2
End Enum
