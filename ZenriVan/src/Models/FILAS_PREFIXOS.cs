/*
 * Holds two string constants naming queue prefixes: cancelamentos and cupons.
 */
namespace ZenriVan.Models
{
    public struct FILAS_PREFIXOS
    {
        public const string cancelamentos = "cancelamentos";
        public const string cupons = "cupons";
   }
}
