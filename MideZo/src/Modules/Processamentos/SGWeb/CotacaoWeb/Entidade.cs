/*
 * Internal lowercase string constants naming three entities, grouped in one static class.
 */
namespace MideZo.Modules.Processamentos.SGWeb.CotacaoWeb
{
    internal static class Entidade
    {
        public const string cotacao = "cotacao";
        public const string item = "item";
        public const string fornecedor = "fornecedor";
    }
}
