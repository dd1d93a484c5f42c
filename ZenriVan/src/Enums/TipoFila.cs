/*
 * Two queue kinds, pendentes (0) and enviados (1), named in lower case.
 */
namespace ZenriVan.Enums
{
    public enum TipoFila
    {
        pendentes,
        enviados
    }
}
