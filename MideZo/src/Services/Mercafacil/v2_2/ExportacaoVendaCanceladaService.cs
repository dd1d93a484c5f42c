/*
 * Runs the cancelled-sales export for the integration's branch and blocks until the task ends. The
 * exporter is chosen by integration version, and since true is always returned, failures arrive
 * only as exceptions.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Factories.Mercafacil;
using ZenriVan.Interfaces.Mercafacil;
using MideZo.Interfaces.Mercafacil;
using MideZo.Model;

namespace MideZo.Services.Mercafacil.v2_2
{
    internal class ExportacaoVendaCanceladaService : IExportacaoVendaCanceladaService
    {
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            CancelamentosExporterFactory.CriarCancelamentosExporter(integracao.GetVersao(), integracao.Filial)
                .Exportar(realTimeLogger)
                .GetAwaiter().GetResult();
            return true;
        }
    }
}
