namespace GalnoNor.Models
{
    /// <summary>
    /// Níveis de log suportados, compatível com Serilog
    /// Mapeamento: Debug=Debug, Information=Information, Warning=Warning, Error=Error, Fatal=Fatal
    /// </summary>
    public enum LogLevel
    {
        /// <summary>
        /// Informações detalhadas para debugging
        /// </summary>
        Debug,
        
        /// <summary>
        /// Informações gerais sobre o funcionamento
        /// </summary>
        Information,

        /// <summary>
        /// Mesmo nível que Information
        /// </summary>
        Info = Information,
        
        /// <summary>
        /// Situações que podem ser problemáticas
        /// </summary>
        Warning,
        
        /// <summary>
        /// Erros que impedem operação específica
        /// </summary>
        Error,
        
        /// <summary>
        /// Erros críticos que podem parar a aplicação
        /// </summary>
        Fatal
    }
}
