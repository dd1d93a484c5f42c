/*
 * Holds the TipoPath enum, values 0 to 3, inside an internal class.
 */
namespace DorveTo.Model
{
    internal class Enums
    {
        public enum TipoPath
        {
            Normal = 0,
            Cancelamento = 1,
            Inutilizacao = 2,
            Logs = 3
        }
    }
}
