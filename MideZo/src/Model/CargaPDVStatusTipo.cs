/*
 * Integer status codes 1 to 5 for a PDV load, usable as plain int constants in comparisons and
 * switch cases.
 */
namespace MideZo.Model
{
    public static class CargaPDVStatusTipo
    {
        public const int PENDENTE = 1;
        public const int EXECUTADA = 2;
        public const int CANCELADA = 3;
        public const int ERRO = 4;
        public const int FINALIZADA = 5;
    }
}
