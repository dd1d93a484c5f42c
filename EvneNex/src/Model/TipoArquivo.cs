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
        Contingencia = 9,
        // Names the WSLinear (DorveTo) uses: the pending-folder files (-procNFe, -ContOff,
        // -Pendente, -CancNFe, as RetornarTipoArquivo reads them back), the received documents
        // and the GED events
        XML_DISTRIBUICAO_NFCE = Autorizacao,
        XML_PROCESSAMENTO_CENTRALIZADO = Contingencia,
        XML_PROCESSAMENTO_PENDENTE = Pendente,
        XML_CANCELAMENTO_NFCE_PENDENTE = CancelamentoPendente,
        XML = Autorizacao,
        XML_NORMAL = Autorizacao,
        NFCe = Autorizacao,
        NFCeCancelamento = Cancelamento,
        CancelamentoHomologado = Cancelamento,
        AUTORIZACAO = Autorizacao,
        CANCEL = Cancelamento,
        INUTIL = Inutilizacao,
        TipoArquivoNFe = Autorizacao,
        TipoArquivoCancelamento = Cancelamento,
        TipoArquivoInutilizacao = Inutilizacao,
        TipoArquivoContingencia = Contingencia,
        TipoArquivoSubstituta = 10
    }
}
