/*
 * Wires up the daily coupon export for one branch and runs it to the end on the calling thread.
 * The mapper and logger come from the shared service container, and every repository is created
 * new on each call. The automatic daily service wraps the daily coupon service and returns a
 * boolean, which is passed straight back.
 */
using System.Text.Json;
using AutoMapper;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Repositories.CresceVendas;
using ZenriVan.Services.CresceVendas.V2.Cargas;

namespace MideZo.Services.CresceVendas
{
    class ExportaVendaFinalService
    {
        public bool Exportar(int filial)
        {
            // This one integration repository is shared by the daily coupon service and the
            // cancelled-coupon service built inside it.
            var integracaoRepository = new IntegracaoRepository(MideZo.GerenciadorServicos.ServiceContainer.GetInstance<RenveLio.Logging.IGalnoNor>());
            var cuponsService = new CuponsDiarioService(GerenciadorServicos.ServiceContainer.GetInstance<AutoMapper.IMapper>()
                , integracaoRepository
                , new FilaRepository<BaseCupom>()
                , new ZenriVan.Services.CuponsCanceladosService(new CuponsCanceladosRepository(new FilaRepository<FilaCancelamento>()), integracaoRepository));
            var cuponsAutomaticoService = new CuponsDiarioAutomaticoService(cuponsService, new ControleRepository(), new CupomRepository(new ItemCupomRepository(), new PagamentoRepository()));

            // GetAwaiter().GetResult() blocks until the export task ends and rethrows a failure as
            // the original exception rather than an AggregateException.
            return cuponsAutomaticoService.ProcessarExportacaoAutomatica(filial).GetAwaiter().GetResult();
        }
    }
}
