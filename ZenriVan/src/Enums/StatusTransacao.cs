/*
 * Shared enums for payment, cancellation, sale and fiscal document types. It also holds a helper
 * that maps each integration to the integer status value meaning a confirmed transaction.
 */
namespace ZenriVan.Enums
{
    public enum TipoPagamento
    {       
        Dinheiro,
        Cheque,
        CartaoCredito,
        CartaoDebito,
        VoucherRefeicao,
        Pix,
        CarteiraDigital,
        Cashback,
        /// <summary>
        /// Outros is pinned to 999 while the others count up from 0, so Pix is 5 and Cashback is 7.
        /// </summary>
        Outros = 999
    }

    public enum TipoCancelamento
    {
        Normal = 0,
        Substituicao = 1,
        Desintencia = 2,
        ExclusivamenteNaPdv = 3,
        Cliente = 4
    }

    public enum TipoVenda
    {
        /// <summary>
        /// Starts at 1, so a default TipoVenda value of 0 matches no member.
        /// </summary>
        Efetiva = 1,
        Cancelado = 2
    }

    public enum TipoDocumento
    {
        SAT = 0,
        NFCE = 1
    }

    public static class StatusTransacaoComum
    {
        public static int GetConfirmStatus(TipoIntegracao tipoIntegracao)
        {
            // An enum's GetHashCode yields its underlying int, so CRESCEVENDAS gives 1 and every
            // other value gives 3.
            return tipoIntegracao switch
            {
                TipoIntegracao.MERCAFACIL => Mercafacil.StatusTransacao.Confirm.GetHashCode(),
                TipoIntegracao.CRESCEVENDAS => CresceVendas.StatusTransacao.Finalizado.GetHashCode(),
                TipoIntegracao.IDEVER => Mercafacil.StatusTransacao.Confirm.GetHashCode(),
                _ => Mercafacil.StatusTransacao.Confirm.GetHashCode(),
            };
        }
    }
}
