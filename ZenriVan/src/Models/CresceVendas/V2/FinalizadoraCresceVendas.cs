/*
 * Numbers the CresceVendas V2 payment types from 1 to 8, with Outros last.
 */
using ZenriVan.Models.CresceVendas.V2;

namespace ZenriVan.Models.CresceVendas.V2
{
    public enum FinalizadoraCresceVendas
    {
        Dinheiro = 1,
        CartaoDebito = 2,
        CartaoCredito = 3,
        Cheque = 4,
        Refeicao = 5,
        Pix = 6,
        CarteiraDigital = 7,
        Outros = 8
    }
}
