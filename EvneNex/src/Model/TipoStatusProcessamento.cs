namespace EvneNex.Model
{
    /// <summary>
    /// Enum que indentifica o status de processamento das tabelas LogCFe e LogCFeProcesssameto
    /// </summary>
    public enum TipoStatusProcessamento
    {
        /// <summary>
        /// Não foi executado o processamento
        /// </summary>
        NaoExecutado = 0,
        /// <summary>
        /// Processamento executado de forma assincrona, onde o retorno é gravado no banco
        /// </summary>
        Executado = 1,
        /// <summary>
        /// Processamento em execução no Monitor
        /// </summary>
        EmExecucaoMonitor = 2,
        /// <summary>
        /// Processamento em execução no Painel NFC-e - Manutenção
        /// </summary>
        EmExecucaoPainel = 3,
        /// <summary>
        /// Processamento executado com erro
        /// </summary>
        Erro = 4
    }
}
