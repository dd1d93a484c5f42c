using static MideZo.GerenciadorServicos;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Factories.Mercafacil;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.Mercafacil;
using MideZo.Interfaces.Mercafacil;
using MideZo.Model;

namespace MideZo.Services.Mercafacil.v2_2
{
    internal class ExportacaoVendaLoteService : IExportacaoVendaLoteService
    {
        /// <summary>
        /// The mapper and cupom repository come from the service container. It blocks until the
        /// export finishes, and failures arrive only as exceptions.
        /// </summary>
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            CuponsExporterFactory.CriarCuponsExporter(integracao.GetVersao(), integracao.Filial,
                    ServiceContainer.GetInstance<AutoMapper.IMapper>(),
                    ServiceContainer.GetInstance<ICupomRepository>())
                    .Exportar(realTimeLogger)
                    .GetAwaiter().GetResult();
            return true;
        }
    }
}
