namespace EvneNex.Model
{
    /// <summary>
    /// Identifica o tipo de arquivo XML
    /// </summary>
    public enum TipoXML
    {
        /// <summary>
        /// Identifica o arquivo como XML autorizado, contendo dados de NF-e
        /// </summary>
        protNFe = 0,
        /// <summary>
        /// Identifica o arquivo como XML de inutilização, contendo dados de NF-e
        /// </summary>
        InutNFe = 1,
        /// <summary>
        /// Identifica o arquivo como XML de cancelamento, contendo dados de NF-e
        /// </summary>
        CancNFe = 2,
        /// <summary>
        /// Identifica o arquivo como XML com contigência, contendo dados de NF-e
        /// </summary>
        ContNFe = 3,
        /// <summary>
        /// Identifica o arquivo como XML denegado, contendo dados de NF-e
        /// </summary>
        DenegNFe = 4
    }
}
