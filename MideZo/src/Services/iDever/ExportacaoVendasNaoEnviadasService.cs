/*
 * Reprocesses a branch's coupons that were not sent, through the iDever coupon service, forwarding
 * the real-time monitor logger. The not-sent service combines the coupon repository, the coupon
 * service, the container's logger and a control repository. The caller waits on the task
 * synchronously.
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

public class ExportacaoVendasNaoEnviadasService
{
    public bool Exportar(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
    {
        IGalnoNor logger = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<IGalnoNor>();

        var cupomRepository = new CupomRepository(new ItemCupomRepository(), new PagamentoRepository());
        var cuponsService = new CuponsService(GerenciadorServicos.ServiceContainer.GetInstance<AutoMapper.IMapper>(),
            new IntegracaoRepository(logger), new FilaRepository<BaseCupom>());
        
        var cuponsNaoEnviadosService = new CuponsNaoEnviadosService(cupomRepository, cuponsService, logger, new ControleRepository());
        // Blocks until the task completes and returns its boolean as is.
        return cuponsNaoEnviadosService.ProcessarCuponsNaoEnviados(filial, realTimeLogger).GetAwaiter().GetResult();
    }
}
