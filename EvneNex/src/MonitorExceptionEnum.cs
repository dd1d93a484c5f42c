/*
 * Severity values carried by MonitorException in its Type field.
 */
namespace EvneNex
{
    public class MonitorExceptionEnum
    {
        public enum Types
        {
            Erro,
            Info,
            Alerta
        }
    }
}
