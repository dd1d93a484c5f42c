/*
 * Lists supported locales; only PT_BR is defined.
 */
namespace ZenriVan.Locales
{
    public enum Idioma
    {
        PT_BR
    }
}
