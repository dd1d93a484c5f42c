namespace EvneNex.Model
{
    /// <summary>
    /// Enum que Identifica o tipo de processamento realizado
    /// </summary>
    public enum TipoProcessamento
    {
        /// <summary>
        /// Zero is the default of any field of this type, so an unset value reads as Indefinido.
        /// </summary>
        Indefinido = 0,
        /// <summary>
        /// Verifica XML em regstrado em RV-SG com tratamento de pendencias de registros de NFC-e como possíveis contingências, mas que na verdade é uma nota normal
        /// </summary>
        ContFaltWSArqLogCFe = 1,
        /// <summary>
        /// Conclusão se o registro existe no Winsat e no LogCFe
        /// </summary>
        RegFaltWSArq = 2,
        /// <summary>
        /// Conclui se o registro existe no winsat e no logNFCe
        /// </summary>
        RegFaltLogCFe = 3,
        ContTrans = 4,
        PendTrans = 5,
        DivergStatus = 6,
        DivergValor = 7,
        CorrigChaveDuplicada = 8,
        /// <summary>
        /// Correção de Status,estava sendo executado pela tela de manutenção de registros apenas
        /// </summary>
        RegStatusRejeitado = 9,
        DivergenciaXMLEmpresa = 10,
        /// <summary>
        /// This value is 11 and is not numerically tied to
        /// TipoProcImpColetorEnum.RVSemRelacionamento, which is 1.
        /// </summary>
        RVSemRelacionamentoNFCe = 11,
        CorrigRegistroDuplicado = 12,
        CorrigDataIncorreta = 13,
        XMLCanceladoRVEfetivo = 14,
        XMLEfetivoRVCancelado = 15,
        Contingencia539NaoRemovido = 16,
        /// <summary>
        /// Values run contiguously from 0 to 17, so a new kind would take 18.
        /// </summary>
        ReprocRVLogVendaxLogfin = 17,
        // Names with which the WSLinear (DorveTo) selects the routines above in manual runs
        EncontrarDivergencias = ContFaltWSArqLogCFe,
        IncluirRegsLogECFs = RegFaltWSArq,
        IncluirRegsLogCfe = RegFaltLogCFe,
        RegistrosFaltantesLogCfe = RegFaltLogCFe,
        Contingencia = ContTrans,
        Pendentes = PendTrans,
        ProcessarDivergenciasStatus = DivergStatus,
        DivergenciaStatusNFCe = DivergStatus,
        DivergenciaVlrCFeXTribPis = DivergValor,
        CorrigirChavesDuplicadas = CorrigChaveDuplicada,
        ProcessarRejeicao539 = RegStatusRejeitado,
        DivergenciasEmpresa = DivergenciaXMLEmpresa,
        RVSemRelacaoNFCe = RVSemRelacionamentoNFCe,
        CorrigirRegistrosDuplicado = CorrigRegistroDuplicado,
        CorrigirDataIncorreta = CorrigDataIncorreta,
        ReverterCasoSIANparaEfetivo = XMLCanceladoRVEfetivo,
        BuscaRVDuplicados = Contingencia539NaoRemovido,
        BuscaDuplicados = 18,
        CancelamentoIndevido = 19,
        LoteInutilizado = 20,
        // processamento_id of the collector import in wslinear_processamento_dados
        ImportacaoTabelaColetor = 4
    }
}
