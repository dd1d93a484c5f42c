/*
 * Exports the pending cancelled coupons of one branch and blocks until that work ends. One logger
 * from the service container goes to both the integration repository and the cancellations
 * service. A single cancellation queue repository is handed to the cancelled-coupon repository and
 * also directly to the cancellations service, so both work on the same instance.
 */
using System.Text.Json;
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
    public class ExportacaoCancelamentosService
    {
        public bool Exportar(int filial)
        {
            IGalnoNor logger = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<IGalnoNor>();
            
            var integracaoRepository = new IntegracaoRepository(logger);
            var filaRepositoryFilaCancelamento = new FilaRepository<FilaCancelamento>();
            
            var cancelamentosService = new CancelamentosService(
                new CancelamentosRepository(),
                new ZenriVan.Services.CuponsCanceladosService(new CuponsCanceladosRepository(filaRepositoryFilaCancelamento), integracaoRepository),
                new ControleRepository(),
                filaRepositoryFilaCancelamento, 
                integracaoRepository,
                logger
            );
            
            // The task's outcome isn't inspected, so true comes back whenever the wait returns
            // without an exception.
            cancelamentosService.ExportarCuponsCanceleadosPendentes(filial).GetAwaiter().GetResult();
            
            return true;
        }
    }
}
