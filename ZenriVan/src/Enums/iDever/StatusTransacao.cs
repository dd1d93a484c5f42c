/*
 * iDever transaction states with fixed numbers; values 1 and 2 are skipped.
 */
namespace ZenriVan.Enums.iDever
{
    public enum StatusTransacao
    {
        Iniciado = 0,
        Descontos = 3,
        Cashback = 4,
        CancelamentoCashback = 5,
        Cancelado = 6,
    }
}
