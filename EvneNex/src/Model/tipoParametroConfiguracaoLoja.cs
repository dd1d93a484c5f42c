namespace EvneNex.Model
{
    /// <summary>
    /// Enum que identifica tipo de parametros de configuração
    /// </summary>
    public enum tipoParametroConfiguracaoLoja
    {
        /// <summary>
        /// Caminho de execução do recuperar nota perdida
        /// </summary>
        RX = 1
    }
}
