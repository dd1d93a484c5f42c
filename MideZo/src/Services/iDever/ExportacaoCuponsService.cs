/*
 * Runs the automatic iDever coupon export for one branch. A coupon service, built from the
 * container's mapper plus a new integration repository and coupon queue, is wrapped with control
 * and coupon repositories. The boolean result of the task is returned after blocking on it.
 */
using System.Text.Json;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Services.iDever.v1;
using ZenriVan.Services.iDever.v1.Cargas;
using RenveLio.Logging;

namespace MideZo.Services.iDever;

public class ExportacaoCuponsService
{
    public bool Exportar(int filial)
    {
        IGalnoNor logger = MideZo.GerenciadorServicos.ServiceContainer.GetInstance<IGalnoNor>();

        var cuponsService = new CuponsService(GerenciadorServicos.ServiceContainer.GetInstance<AutoMapper.IMapper>(),
            new IntegracaoRepository(logger), new FilaRepository<BaseCupom>());
        
        var cuponsAutomaticoService = new CuponsAutomaticoService(cuponsService
            , new ControleRepository()
            , new CupomRepository(new ItemCupomRepository(), new PagamentoRepository())
        );

        return cuponsAutomaticoService.ProcessarExportacaoAutomatica(filial).GetAwaiter().GetResult();
    }
}
