/*
 * Internal copy of the same 1, 2 and 4 operation codes as the Central namespace.
 */
namespace MideZo.Model.SGWeb.Cotacao
{
    internal static class Operacao
    {
        public const int post = 1;
        public const int put = 2;
        public const int delete = 4;
    }
}
