/*
 * Holds a localized message set. Carregar ignores the requested language and always returns a
 * pt_br instance holding a new MensagensErros.
 */
using ZenriVan.Locales.geral;
using ZenriVan.Locales.pt_br;

namespace ZenriVan.Locales
{
    public class Internacionalizacao
    {
        public IMensagensErros MensagensErros { get; private set; }

        public static Internacionalizacao Carregar(Idioma idioma)
        {
            return pt_br();
        }

        private static Internacionalizacao pt_br()
        {
            return new Internacionalizacao
            {
                MensagensErros = new MensagensErros()
            };
        }
    }
}
