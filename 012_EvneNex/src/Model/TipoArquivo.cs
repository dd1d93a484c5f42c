namespace EvneNex.Model
{
    /// <summary>
    /// Identifica o tipo de arquivo XML
    /// </summary>
    public enum TipoArquivo
    {
        /// <summary>
        /// Identifica arquivo autorizado
        /// </summary>
        Autorizacao = 1,
        /// <summary>
        /// Identifica arquivo cancelado
        /// </summary>
        Cancelamento = 2,
        /// <summary>
        /// Identifica arquivo pendente
        /// </summary>
        Pendente = 3,
        /// <summary>
        /// Identifica cancelamento pendente
        /// </summary>
        CancelamentoPendente = 4,
        /// <summary>
        /// Identifica arquivo inutilizado
        /// </summary>
        Inutilizacao = 5,
        /// <summary>
        /// Identifica arquivo denegado
        /// </summary>
        Denegado = 6,
        /// <summary>
        /// Identifica arquivo com contigência
        /// </summary>
        Contingencia = 9
    }
}
