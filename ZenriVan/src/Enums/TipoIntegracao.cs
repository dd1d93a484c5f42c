/*
 * Integration ids are explicit and not in declaration order: IDEVER is 16 and CRESCEVENDAS is 17.
 */
namespace ZenriVan.Enums
{
    public enum TipoIntegracao
    {
        MERCAFACIL = 10,
        CRESCEVENDAS = 17,
        IDEVER = 16
    }
}
