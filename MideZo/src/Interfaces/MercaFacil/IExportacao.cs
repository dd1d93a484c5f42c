/*
 * Internal export contract that takes an integration record and a real-time logger and returns a
 * bool.
 */
using ZenriVan.DatabaseLoggers;
using MideZo.Interfaces.MercaFacil;
using MideZo.Model;

namespace MideZo.Interfaces.Mercafacil
{
    internal interface IExportacao
    {
        bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger);
    }
}
