/*
 * Public export contract with the same Exportar signature as the internal IExportacao.
 */
using ZenriVan.DatabaseLoggers;
using MideZo.Model;

namespace MideZo.Interfaces.MercaFacil
{
    public interface IExportacaoVendaNaoEnviadaService
    {
        bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger);
    }
}
