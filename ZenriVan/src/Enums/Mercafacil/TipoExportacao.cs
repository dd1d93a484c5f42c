/*
 * Four Mercafacil export kinds, numbered 0 to 3 in declaration order.
 */
namespace ZenriVan.Enums.Mercafacil
{
    public enum TipoExportacao
    {
        Produtos = 0,
        Operadores = 1,
        Cupons = 2,
        Cancelamentos = 3
    }
}
