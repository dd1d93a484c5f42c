namespace EvneNex.Model
{
    /// <summary>
    /// Members are numbered implicitly from 0, so inserting one shifts every later value.
    /// </summary>
    public enum TipoLog
    {
        WSlinear,
        VelleTo,
        LinearProcessamento,
        GED, //gerenciamento eletronico de documentos
        WSManutencaoRegistros,
        ZenriVan,
        CyviVia,
        NoSpecified
    }
}
