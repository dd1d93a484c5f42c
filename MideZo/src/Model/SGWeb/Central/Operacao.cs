/*
 * Operation codes are powers of two, so they can be combined as bit flags.
 */
namespace MideZo.Model.SGWeb.Central
{
    static class Operacao
    {
        public const int post = 1;
        public const int put = 2;
        public const int delete = 4;
    }
}
