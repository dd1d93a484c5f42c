namespace EvneNex.Model
{
    /// <summary>
    /// Enum que indentifica as funções de transmissão no concentrador
    /// </summary>
    public enum TipoExecProcessamento
    {
        /// <summary>
        /// Não identificado
        /// </summary>
        Indefinido = 0,
        /// <summary>
        /// Processamento ocorreu de forma automática
        /// </summary>
        Automatico = 1,
        /// <summary>
        /// Processamento ocorreu de forma manual
        /// </summary>
        Manual = 2,
        /// <summary>
        /// Processamento automático disparado por outro processamento (lido pelo painel)
        /// </summary>
        AutomaticoProcesso = 3,
        Completo = 4,
        TodasECF = 5,
        ColetorDados = 6,
        tpeExecutante = 7,
        processamentoautomatico = Automatico,
        ManualDiaMes = Manual,
        ManualIntervalo = Manual
    }
}
