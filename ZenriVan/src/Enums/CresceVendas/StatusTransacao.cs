/*
 * CresceVendas transaction states; Finalizado (1) is the one StatusTransacaoComum treats as
 * confirmed.
 */
namespace ZenriVan.Enums.CresceVendas
{
    public enum StatusTransacao
    {
        Iniciado = 0,
        Finalizado = 1
    }
}
