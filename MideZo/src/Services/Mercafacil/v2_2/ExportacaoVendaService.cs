/*
 * Runs the pending cupons export for the integration's branch and blocks until the task ends. A
 * factory picks the exporter by integration version and receives the mapper and cupom repository
 * from the service container. True is always returned, so failures arrive only as exceptions.
 */
using static MideZo.GerenciadorServicos;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Factories.Mercafacil;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.Mercafacil;
using MideZo.Interfaces.Mercafacil;
using MideZo.Model;

namespace MideZo.Services.Mercafacil.v2_2
{
    internal class ExportacaoVendaService : IExportacaoVendaService
    {
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            CuponsPendentesExporterFactory.CriarCuponsPendentesExporter(integracao.GetVersao(), integracao.Filial,
                    ServiceContainer.GetInstance<AutoMapper.IMapper>(),
                    ServiceContainer.GetInstance<ICupomRepository>())
                    .Exportar(realTimeLogger)
                    .GetAwaiter().GetResult();
            return true;           
        }
    }
}
