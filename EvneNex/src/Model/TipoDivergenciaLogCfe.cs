namespace EvneNex.Model
{
    /// <summary>
    /// Values are explicit codes from 8001 to 8006, so default(TipoDivergenciaLogCfe), which is
    /// zero, matches no member.
    /// </summary>
    public enum TipoDivergenciaLogCfe
    {
        TotNFCe_TotItensNFCe = 8001,         // divergência entre totalizador NFC-e Venda e total dos itens NFC-e
        TotNFCe_TotRV = 8002,                // divergência entre totalizador NFC-e Venda e RV
        NFceCanc_RVEfet = 8003,              // divergência de NFC-e cancelada mas tem RV efetiva
        TotIcms_TotIcmsItens = 8004,         // divergência no total de ICMS da NFC-e e total unitario dos itens dos ICMS
        NfceSemRV = 8005,                    // nota sem relacionamento em RV
        RVSemNfce = 8006                     // registro de venda sem NFC-e
    }
}
