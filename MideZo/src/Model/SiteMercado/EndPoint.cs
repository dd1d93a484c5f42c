/*
 * Relative API v1 paths for the OAuth token, product integration and store resources.
 */
namespace MideZo.Model.SiteMercado
{
    public static class EndPoint
    {
        public const string TOKEN = "api/v1/oauth/token";
        public const string PRODUTO = "api/v1/produtointegracao";
        public const string LOJA = "api/v1/loja";
    }
}
