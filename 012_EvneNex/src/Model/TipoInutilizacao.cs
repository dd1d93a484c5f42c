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
        Pendentes = 1

    }
}
