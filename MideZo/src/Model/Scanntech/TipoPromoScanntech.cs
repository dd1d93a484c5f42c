/*
 * Promotion kinds numbered from 1, so the default value 0 matches no member.
 */
namespace MideZo.Model.Scanntech
{
    public enum TipoPromoScanntech
    {
        promocionesConLimitePorTicket = 1,
        promociones = 2
    }
}
