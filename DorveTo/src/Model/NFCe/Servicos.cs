namespace DorveTo.Model.NFCe
{
    /// <summary>
    /// servico_id of webservices_nfce, as servicos_webservices_nfce numbers the SEFAZ services.
    /// </summary>
    public enum Servicos
    {
        NfeStatusServico = 1,
        NfeInutilizacao = 2,
        NFeAutorizacao = 3,
        NFeRetAutorizacao = 4,
        RecepcaoEvento = 5,
        NfeConsultaProtocolo = 6,
        NfeConsultaCadastro = 7
    }
}
