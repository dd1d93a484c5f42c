namespace EvneNex.Model
{
    /// <summary>
    /// Enum que identifica tipo de status dos arquivos no diretório de notas fiscais
    /// </summary>
    public enum WSStatus
    {
        /// <summary>
        /// Arquivo com status de autorizado
        /// </summary>
        Autorizacao = 1,
        /// <summary>
        /// Arquivo com status de cancelamento
        /// </summary>
        Cancelamento = 2,
        /// <summary>
        /// Arquivo com status de pendente
        /// </summary>
        Pendente = 3,
        /// <summary>
        /// Arquivo com status de inutilização
        /// </summary>
        Inutilizacao = 4,
        /// <summary>
        /// Arquivo com status rejeitado
        /// </summary>
        Rejeicao = 5,
        /// <summary>
        /// Arquivo com status de cancelamento com pendência
        /// </summary>
        CancelamentoPendente = 6,
        /// <summary>
        /// Arquivo com status de inutilização pendente
        /// </summary>
        InutilizacaoPendente = 7,
        /// <summary>
        /// Arquivo com status de contingência
        /// </summary>
        Contingencia = 9,
        /// <summary>
        /// Arquivo denegado
        /// </summary>
        Denegado = 10,
        // Names the WSLinear (DorveTo) checks protocols and signatures under
        WSAutorizado = Autorizacao,
        Autorizada = Autorizacao,
        NFeAutorizacao = Autorizacao,
        Normal = Autorizacao,
        Retransmitir = Autorizacao,
        Status = Autorizacao,
        Ok = Autorizacao,
        WSCancelado = Cancelamento,
        Cancelado = Cancelamento,
        NFeCancelamento = Cancelamento,
        WsInutilizado = Inutilizacao,
        Inutilizada = Inutilizacao,
        NFeInutilizacao = Inutilizacao,
    }
}
