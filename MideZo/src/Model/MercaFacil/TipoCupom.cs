/*
 * Coupon kinds with explicit numeric values; the values 2 to 5 have no member.
 */
namespace MideZo.Model.MercaFacil
{
    public enum TipoCupom
    {
        Efetivo = 1,
        CupomCancelado = 6,
    }
}
