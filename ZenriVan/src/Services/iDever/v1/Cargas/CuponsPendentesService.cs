/*
 * Sends a branch's next pending coupons to iDever. It first reads the last exported sequence of
 * the iDever "cupons" pending queue. The repository then loads the pending coupons that follow
 * that sequence, and the list goes to the export service's pending batch method. Nothing is
 * caught, so true is returned only when all three steps finish.
 */
#region

using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using System.Threading.Tasks;

#endregion

namespace ZenriVan.Services.iDever.v1.Cargas
{
    public class CuponsPendentesService
    {
        private readonly ICupomRepository _cupomRepository;
        private readonly IFilaRepository<BaseCupom> _filaCupomRepository;
        private readonly IExportacaoCupomIdeverService _cuponsService;
        private readonly RenveLio.Logging.IGalnoNor _logger;

        public CuponsPendentesService(ICupomRepository cupomRepository, IFilaRepository<BaseCupom> filaCupomRepository, IExportacaoCupomIdeverService cuponsService,
            RenveLio.Logging.IGalnoNor logger)
        {
            _cupomRepository = cupomRepository;
            _filaCupomRepository = filaCupomRepository;
            _cuponsService = cuponsService;
            _logger = logger;
        }

        public async Task<bool> ProcessarCuponsPendentes(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            // The queue position is read here, and this class writes nothing back to the queue.
            var ultimaSequenciaExportada = _filaCupomRepository.RecuperaFila(TipoFila.pendentes, TipoIntegracao.IDEVER, "cupons");
            var listaCupons = _cupomRepository.CarregarProximosPendentes(TipoIntegracao.IDEVER, filial, ultimaSequenciaExportada, realTimeLogger);

            await _cuponsService.ProcessarExportacaoManualPendetesLote(listaCupons);

            return true;
        }
    }
}
