namespace EvneNex.Model
{
    /// <summary>
    /// Enum que identifica tipo de arquivo do diretório de notas fiscais
    /// </summary>
    public enum WSTipoArq  // tabela: nfe_arq.arq_status
    {
         /// <summary>
        /// Arquivo com status de autorizado
        /// </summary>
        Autorizacao = 1,
        /// <summary>
        /// Arquivo com status de contingência
        /// </summary>
        Contingencia = 2,
        /// <summary>
        /// Arquivo com status de pendente
        /// </summary>
        Pendente = 3,
        /// <summary>
        /// Arquivo com status de cancelamento pendente
        /// </summary>
        CancelamentoPendente = 4
    }
}
