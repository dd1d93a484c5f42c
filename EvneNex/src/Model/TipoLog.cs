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
        NoSpecified,
        // Nomes com que o WSLinear (DorveTo) grava no seu próprio log
        Erro = WSlinear,
        Informacao = WSlinear,
        DEBUG = WSlinear,
        normal = WSlinear,
        texto = WSlinear,
        MensagemEnter = WSlinear,
        Processamento = WSlinear,
        Processamentos = WSlinear,
        PROCESSAMENTO = WSlinear,
        PROCESSAMENTO_ARQUIVOS = WSlinear,
        ProcessamentoWebService = WSlinear,
        Manutencao = WSManutencaoRegistros
    }
}
