/*
 * Processes a branch's pending coupons through the iDever coupon service and reports progress to
 * the given real-time monitor logger. The pending service gets a coupon repository, a coupon queue
 * repository, the coupon service and the container's logger, and the call waits for its boolean
 * result.
 */
using System.Text.Json;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Services.iDever.v1;
using ZenriVan.Services.iDever.v1.Cargas;
using RenveLio.Logging;

namespace MideZo.Services.iDever;

public class ExportacaoVendasPendentesService
{
    public bool Exportar(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
    {
        IGalnoNor logger = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<IGalnoNor>();

        var cupomRepository = new CupomRepository(new ItemCupomRepository(), new PagamentoRepository());
        // This queue repository goes to the pending service, while the coupon service below is
        // given a separate instance of the same type.
        var cuponsRepository = new FilaRepository<BaseCupom>();
        var cuponsService = new CuponsService(GerenciadorServicos.ServiceContainer.GetInstance<AutoMapper.IMapper>(),
            new IntegracaoRepository(logger), new FilaRepository<BaseCupom>());
        
        var cuponsPendentesService = new CuponsPendentesService(cupomRepository, cuponsRepository, cuponsService, logger);
        return cuponsPendentesService.ProcessarCuponsPendentes(filial, realTimeLogger).GetAwaiter().GetResult();
    }
}
