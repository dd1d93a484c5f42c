/*
 * Compra and Insert are aliases of SINCRONO (0) and compare equal to it; ASSINCRONO is 1.
 */
namespace ZenriVan.Enums
{
    public enum TipoExportacaoDados
    {
        SINCRONO,
        ASSINCRONO,
        Compra = SINCRONO,
        Insert = SINCRONO
    }
}
