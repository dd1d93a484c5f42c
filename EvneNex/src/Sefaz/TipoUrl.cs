namespace EvneNex.Sefaz
{
    /// <summary>
    /// Enum que identifica tipo de URL para impressão em DANFE
    /// </summary>
    public enum TipoUrl
    {
        /// <summary>
        /// URL para impressao na tag de chave de acesso
        /// </summary>
        Chave = 0,
        /// <summary>
        /// URL para impressão de XML no QRCODE
        /// </summary>
        QRCode = 1
    }
}
