/*
 * Processes the pending coupons of one branch, passing the real-time monitor logger through, and
 * waits for the boolean result. The pending service receives a coupon repository, a coupon queue
 * repository, the daily coupon service and the container's logger.
 */
using System.Text.Json;
using AutoMapper;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Repositories.CresceVendas;
using ZenriVan.Services.CresceVendas.V2.Cargas;
using RenveLio.Logging;

namespace MideZo.Services.CresceVendas
{
    public class ExportacaoVendasPendentesService
    {
        public bool Exportar(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            IGalnoNor logger = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<IGalnoNor>();
            
            var cupomRepository = new CupomRepository(new ItemCupomRepository(), new PagamentoRepository());
            // This queue repository goes to the pending service, while the daily coupon service
            // below gets a separate instance of the same type.
            var cuponsRepository = new FilaRepository<BaseCupom>();
            var cuponsService = new CuponsDiarioService(GerenciadorServicos.ServiceContainer.GetInstance<AutoMapper.IMapper>()
                , new IntegracaoRepository(logger)
                , new FilaRepository<BaseCupom>()
                , new ZenriVan.Services.CuponsCanceladosService(new CuponsCanceladosRepository(new FilaRepository<FilaCancelamento>()), new IntegracaoRepository(logger)));
            
            var cuponsPendentesService = new CuponsPendentesService(cupomRepository, cuponsRepository, cuponsService, logger);
           
            // Blocks the calling thread; an exception thrown by the task surfaces here unwrapped.
            return cuponsPendentesService.ProcessarCuponsPendentes(filial, realTimeLogger).GetAwaiter().GetResult();
        }
    }
}
