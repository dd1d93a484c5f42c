namespace CyteDor.SatClass
{
    /// <summary>
    /// Fiscal-coupon helpers shared with the till. TipoDados names each value the till asks the
    /// operator to type in (POS slip entry, Site Mercado order).
    /// </summary>
    public class clsSatFiscal
    {
        public enum TipoDados
        {
            POS,
            Adquirente,
            Bandeira,
            Carteira_Tesouraria,
            NSU,
            CodigoAutorizacao,
            HoraTransacao,
            Parcelamento,
            Pedido_Site_Mercado_IFood
        }
    }
}
