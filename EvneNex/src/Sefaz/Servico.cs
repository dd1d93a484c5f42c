namespace EvneNex.Sefaz
{
    /// <summary>
    /// Enum que identifica serviço do modelo Web Service da SEFAZ
    /// </summary>
    public enum Servico
    {
        /// <summary>
        /// Serviço de status da nota fiscal
        /// </summary>
        NfeStatusServico = 1,
        /// <summary>
        /// Serviço de inutilização de nota fiscal
        /// </summary>
        NfeInutilizacao = 2,
        /// <summary>
        /// Serviço de autorização de nota fiscal
        /// </summary>
        NFeAutorizacao = 3,
        /// <summary>
        /// Serviço de retorno da autorização de nota fiscal
        /// </summary>
        NFeRetAutorizacao = 4,
        /// <summary>
        /// Serviço de recepção do evento
        /// </summary>
        RecepcaoEvento = 5,
        /// <summary>
        /// Serviço de consulta dos protocolo
        /// </summary>
        NfeConsultaProtocolo = 6
    }
}
