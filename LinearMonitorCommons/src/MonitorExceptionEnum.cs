/*
 * Severity levels for MonitorException; Erro is the zero default.
 */
namespace LinearMonitorCommons
{
    public class MonitorExceptionEnum
    {
        public enum Types
        {
            Erro = 0,
            Info = 1,
            Alerta = 2
        }
    }
}
