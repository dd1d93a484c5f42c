/*
 * Declares an asynchronous export that reports through a real-time monitor logger.
 */
using ZenriVan.DatabaseLoggers;
using System.Threading.Tasks;

namespace ZenriVan.Interfaces.Mercafacil
{
    public interface IExporter
    {
        Task Exportar(MelroNiaMonitorRealTimeLogger realTimeLogger);
    }
}
