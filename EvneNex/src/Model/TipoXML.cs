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
        DenegNFe = 4,
        // Kinds the WSLinear (DorveTo) records by (XMLPendenteBDMysql.GravarWSArqs): an issued
        // receipt, the sent batch, an event (cancellation) and a voided range
        procNFe = 5,
        NFe = 6,
        enviNFe = 7,
        procEvento = 8,
        ProcInutNFe = 9,
        retInutNFe = ProcInutNFe,
        NFCe = procNFe,
        retAutoriza = procNFe,
        Contingencia = procNFe,
        Denegado = procNFe,
        Processamento = procNFe
    }
}
