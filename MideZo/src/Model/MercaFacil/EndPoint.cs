/*
 * Relative v1 paths for products, operators, coupons, coupon cancellations, coupon lists and
 * loyalty; unlike the SGWeb token path, none of them starts with a slash.
 */
namespace MideZo.Model.MercaFacil
{
    public static class EndPoint
    {
        public const string PRODUTO = "v1/products";
        public const string OPERADOR = "v1/operators";
        public const string VENDAREALIZADA = "v1/coupons";
        public const string VENDACANCELADA = "v1/coupons-cancellation";
        public const string VENDAREALIZADALISTA = "v1/coupons-list";
        public const string CLIENTE = "v1/loyalty";
    }
}
