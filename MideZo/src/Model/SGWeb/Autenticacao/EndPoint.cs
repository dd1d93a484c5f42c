/*
 * Holds the token path, which, unlike the other endpoint classes' paths, starts with a slash.
 */
namespace MideZo.Model.SGWeb.Autenticacao
{
    public static class EndPoint
    {
        public const string TOKEN = "/seguranca/autenticacao/token-api";
    }
}
