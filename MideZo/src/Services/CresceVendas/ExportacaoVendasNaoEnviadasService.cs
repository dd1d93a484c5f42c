/*
 * Reprocesses the coupons of one branch that were not sent, reporting through the supplied
 * real-time monitor logger. The daily coupon service is put together the same way as in the other
 * exporters of this folder. It is then wrapped by the not-sent service, together with its own
 * coupon repository and control repository. The call blocks until the returned task completes.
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
    public class ExportacaoVendasNaoEnviadasService
    {
       public bool Exportar(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
       {
            IGalnoNor logger = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<IGalnoNor>();
            
            var cupomRepository = new CupomRepository(new ItemCupomRepository(), new PagamentoRepository());
            // Two separate IntegracaoRepository instances are created here over the same logger:
            // one for the daily service and one for the cancelled-coupon service.
            var cuponsService = new CuponsDiarioService(GerenciadorServicos.ServiceContainer.GetInstance<AutoMapper.IMapper>()
                , new IntegracaoRepository(logger)
                , new FilaRepository<BaseCupom>()
                , new ZenriVan.Services.CuponsCanceladosService(new CuponsCanceladosRepository(new FilaRepository<FilaCancelamento>()), new IntegracaoRepository(logger)));
            var cuponsNaoEnviadosService = new CuponsNaoEnviadosService(cupomRepository, cuponsService, logger, new ControleRepository());
            
            return cuponsNaoEnviadosService.ProcessarCuponsNaoEnviados(filial, realTimeLogger).GetAwaiter().GetResult();
       }
    }
}
