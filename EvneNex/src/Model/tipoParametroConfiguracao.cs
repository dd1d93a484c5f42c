namespace EvneNex.Model
{
    /// <summary>
    /// Enum que identifica tipo de parametros de configuração
    /// </summary>
    public enum tipoParametroConfiguracao
    {
        /// <summary>
        /// Caminho do diretorio de arquivos autorizados
        /// </summary>
        PASTACONT = 1,
        /// <summary>
        /// Caminho do diretorio de arquivos pendentes
        /// </summary>
        PASTAPEND = 2,
        /// <summary>
        /// Caminho do diretorio de processar arquivos
        /// </summary>
        PROCESSARCONTPEND = 3
    }
}
