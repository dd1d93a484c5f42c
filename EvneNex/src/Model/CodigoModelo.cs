namespace EvneNex.Model
{
    /// <summary>
    /// Enum para identificar o código modelo do documento fiscal
    /// </summary>
    public enum CodigoModelo
    {
        /// <summary>
        /// Modelo indefinido
        /// </summary>
        Indefinido = 0,            //indefinido
        /// <summary>
        /// Código do modelo 55 - Nota Fiscal Eletrônica (NF-E)
        /// </summary>
        NFe = 55,
        /// <summary>
        /// Código do modelo 59 - Cupom Fiscal Eletrônico (CF-E)
        /// </summary>
        CFe = 59,
        /// <summary>
        /// Código do modelo 65 - Nota Fiscal Eletrônica de Consumidor (NFC-e)
        /// </summary>
        NFCe = 65,
        NFCE = NFCe,
        NFC_e = NFCe,
        ModeloNFCe = NFCe,
        SAT = CFe
    }
}
