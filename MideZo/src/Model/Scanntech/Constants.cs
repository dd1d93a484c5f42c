/*
 * Supplies an SQL condition that keeps only rows whose data falls within the last LimiteDiasEnvio
 * days.
 */
using MideZo;
using LinearMonitorCommons;

namespace MideZo.Model.Scanntech
{
    internal static class Constants
    {
        public static string FiltroGeral => $" and data >= date((now() - interval {new ScanntechConfig(0).LimiteDiasEnvio} day)) ";
    }
}
