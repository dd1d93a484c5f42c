/*
 * Exports the pending cancelled coupons of one branch through the iDever cancellation service and
 * waits for it to finish. The cancellation repository sits on a coupon repository built from item
 * and payment repositories. One integration repository and one cancellation queue repository are
 * shared by the cancelled-coupon service and the cancellations service. The coupon service gets
 * its own integration repository.
 */
using System.Text.Json;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Repositories.iDever;
using ZenriVan.Services;
using ZenriVan.Services.iDever.v1;
using ZenriVan.Services.iDever.v1.Cargas;
using RenveLio.Logging;

namespace MideZo.Services.iDever;

public class ExportacaoCancelamentosService
{
    public bool Exportar(int filial)
    {
        IGalnoNor logger = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<IGalnoNor>();
        AutoMapper.IMapper mapper = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<AutoMapper.IMapper>();

        var integracaoRepository = new IntegracaoRepository(logger);

        var filaRepositoryFilaCancelamento = new FilaRepository<FilaCancelamento>();
        
        var cuponsService = new CuponsService(mapper,
            new IntegracaoRepository(logger), new FilaRepository<BaseCupom>());

        var cancelamentosService = new CancelamentosService(cuponsService,
            new CancelamentosRepository(
                new CupomRepository(
                    new ItemCupomRepository(),
                    new PagamentoRepository())),
            new CuponsCanceladosService(new CuponsCanceladosRepository(filaRepositoryFilaCancelamento), integracaoRepository),
            new ControleRepository(), filaRepositoryFilaCancelamento, integracaoRepository, logger);
        
        // The task's result isn't checked; true is returned whenever no exception escapes the
        // wait.
        cancelamentosService.ExportarCuponsCanceleadosPendentes(filial).GetAwaiter().GetResult();
        
        return true;
    }
}
