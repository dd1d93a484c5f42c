/*
 * Three coupon control modes, Normal, Retroativo and Ambos, valued 0 to 2.
 */
namespace ZenriVan.Enums.Mercafacil
{
    internal enum TipoControleCupons
    {
        Normal = 0,
        Retroativo = 1,
        Ambos = 2
    }
}
