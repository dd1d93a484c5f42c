/*
 * The integration name is just the enum member's text, e.g. "MERCAFACIL".
 */
namespace ZenriVan.Enums
{
    internal static class TipoIntegracaoExtension
    {
        public static string ToNomeIntegracao(this TipoIntegracao tipoIntegracao)
        {
            return tipoIntegracao.ToString();
        }
    }
}
