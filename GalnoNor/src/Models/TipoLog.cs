namespace GalnoNor.Models
{
    /// <summary>
    /// Tipos de subpastas de logs disponíveis
    /// </summary>
    public enum TipoLog
    {
        /// <summary>
        /// Log principal do sistema (padrão)
        /// </summary>
        CydeRo,
        
        /// <summary>
        /// Logs da NFCe
        /// </summary>
        VelleTo,
        
        /// <summary>
        /// Logs de processamento
        /// </summary>
        BrivaVex,
        
        /// <summary>
        /// Logs do GED (Gerenciamento Eletrônico de Documentos)
        /// </summary>
        GED,
        
        /// <summary>
        /// Logs dos serviços de manutenção de registros
        /// </summary>
        WSManutencaoRegistros,
        
        /// <summary>
        /// Logs dos serviços de integrações
        /// </summary>
        ZenriVan,
        
        /// <summary>
        /// Logs dos serviços de pagamentos
        /// </summary>
        CyviVia
    }
}
