/*
 * Exports the branch's unsent sales and blocks until done. Unlike its siblings it ignores the
 * integration version and builds the exporter directly. Only the mapper comes from the service
 * container; the cupom, control and BaseCupom queue repositories are created new on every call.
 */
using static MideZo.GerenciadorServicos;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Services.Mercafacil;
using MideZo.Interfaces.MercaFacil;
using MideZo.Model;

namespace MideZo.Services.Mercafacil.v2_2
{
    internal class ExportacaoVendaNaoEnviadaService : IExportacaoVendaNaoEnviadaService
    {
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var cupomExporter = new MercaFacilCargasCuponsNaoEnviadosService(integracao.Filial,
                ServiceContainer.GetInstance<AutoMapper.IMapper>(),
                new CupomRepository(new ItemCupomRepository(), new PagamentoRepository()),
                new ControleRepository(),
                new FilaRepository<BaseCupom>());
            cupomExporter.Exportar(realTimeLogger).GetAwaiter().GetResult();
            return true;
        }
    }
}
