/*
 * Runs the operator export for the integration's branch and blocks until it ends. A factory picks
 * the exporter by integration version, and because true is always returned, failures surface only
 * as exceptions.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Factories.Mercafacil;
using ZenriVan.Interfaces.Mercafacil;
using MideZo.Interfaces.Mercafacil;
using MideZo.Model;

namespace MideZo.Services.Mercafacil.v2_2
{
    internal class ExportacaoOperadorService : IExportacaoOperadorService
    {
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            OperadorExporterFactory.CriarOperadorExporter(integracao.GetVersao(), integracao.Filial)
                .Exportar(realTimeLogger)
                .GetAwaiter().GetResult();
            return true;
        }
    }
}
