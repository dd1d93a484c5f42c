namespace EvneNex.Model
{ 
    /// <summary>
    /// Enum que identifica forma de processamento para Inutilização dos XMLs
    /// </summary>
    public enum TipoInutilizacao
    {
        /// <summary>
        /// Manual
        /// </summary>
        Manual = 0,
        /// <summary>
        /// Pendente
        /// </summary>
        Pendentes = 1,
        // Names the WSLinear (DorveTo) uses: a pending-folder void goes the pending way; a
        // requested void is either a plain range or a number after a sale
        NFCe = Pendentes,
        FaixaNormal = 2,
        NumeroAposNegocio = 3

    }
}
