namespace EvneNex.Model
{
    /// <summary>
    /// Enum para identificar o tipo de status do cupom eletrônico (CF-E)
    /// </summary>
    public enum LogCFeStatus
    {
        /// <summary>
        /// Status que identifica o cupom eletrônico autorizado
        /// </summary>
        Autorizacao = 0,
        /// <summary>
        /// Status que identifica o cupom eletrônico cancelado
        /// </summary>
        Cancelamento = 2,
        /// <summary>
        /// Status que identifica o cupom eletrônico com inutilização
        /// </summary>
        Inutilizacao = 3,
        /// <summary>
        /// Status que identifica o cupom eletrônico denegado
        /// </summary>
        Denegado = 4,
        /// <summary>
        /// Status que identifica o cupom eletrônico com contingência
        /// </summary>
        Contingencia = 9
    }
}
